/*
 * Converts strings to and from Base64 text using TripleDES in ECB mode with PKCS7 padding. The key
 * is one static key, either hashed with MD5 or used as raw UTF-8 bytes. CheckEncrypt passes text
 * through unchanged unless the DataEncrypt setting, the static override or the forced flag asks
 * for encryption. Decrypt needs the same useHashing choice that produced the text.
 */
using System;
using System.Configuration;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;

namespace daltaRa.Common
{
    public class Crypto
    {
        private static string securityKey = "<security-key>";
        /// <summary>
        /// This flag is public and static, so setting it turns on encryption for every CheckEncrypt
        /// call in the process until it is cleared.
        /// </summary>
        public static bool doEncryptOverride = false;

        public static string CheckEncrypt(string toEncrypt, bool useHashing, bool forcedEncryption = false)
        {
            if (!CommonSettings.DataEncrypt && !doEncryptOverride && !forcedEncryption)
            {
                return toEncrypt;
            }

            return Encrypt(toEncrypt, useHashing);
        }

        public static string Encrypt(string toEncrypt, bool useHashing)
        {
            byte[] keyArray;
            byte[] toEncryptArray = Encoding.UTF8.GetBytes(toEncrypt);

            System.Configuration.AppSettingsReader settingsReader = new AppSettingsReader();
            string key = securityKey;

            // With hashing, the key becomes a 16-byte MD5 digest, which is a valid TripleDES
            // length. Without hashing, the raw UTF-8 bytes must already be 16 or 24 bytes long, or
            // setting Key throws.
            if (useHashing)
            {
                MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();
                keyArray = hashmd5.ComputeHash(Encoding.UTF8.GetBytes(key));
                hashmd5.Clear();
            }
            else
                keyArray = Encoding.UTF8.GetBytes(key);

            TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider();
            tdes.Key = keyArray;
            tdes.Mode = CipherMode.ECB;
            tdes.Padding = PaddingMode.PKCS7;

            ICryptoTransform cTransform = tdes.CreateEncryptor();
            byte[] resultArray = cTransform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length);
            tdes.Clear();
            return Convert.ToBase64String(resultArray, 0, resultArray.Length);
        }

        public static bool CanDecrypt(string cipherString, bool withHashing)
        {
            cipherString = cipherString.Trim();

            //If the string was not a nice, clean, 4-byte boundary there's no way it's been encrypted
            if (cipherString.Length % 4 != 0) return false;

            // This is a shape test only and does no trial decryption. It accepts Base64 characters
            // with up to three trailing '=', so "abcd" passes and "ab!d" fails.
            return Regex.IsMatch(cipherString, @"^[a-zA-Z0-9\+/]*={0,3}$", RegexOptions.None);
        }

        public static string Decrypt(string cipherString, bool useHashing)
        {
            try
            {
                byte[] keyArray;
                byte[] toEncryptArray = Convert.FromBase64String(cipherString);
                System.Configuration.AppSettingsReader settingsReader = new AppSettingsReader();
                string key = securityKey;

                if (useHashing)
                {
                    MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();
                    keyArray = hashmd5.ComputeHash(Encoding.UTF8.GetBytes(key));
                    hashmd5.Clear();
                }
                else
                    keyArray = Encoding.UTF8.GetBytes(key);

                TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider();
                tdes.Key = keyArray;
                tdes.Mode = CipherMode.ECB;
                tdes.Padding = PaddingMode.PKCS7;

                ICryptoTransform cTransform = tdes.CreateDecryptor();
                byte[] resultArray = cTransform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length);
                tdes.Clear();
                return Encoding.UTF8.GetString(resultArray);
            }
            catch
            {
                // Any exception is swallowed and an empty string is returned, including invalid
                // Base64 and a padding mismatch from a wrong key or hashing choice.
                return "";
            }
        }
    }
}
