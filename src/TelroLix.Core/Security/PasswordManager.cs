using System;
using System.Security.Cryptography;
using System.Text;

namespace TelroLix.Security
{
    /// <summary>
    /// Password hashing. A hash is PBKDF2 (HMAC-SHA1, 10000 rounds) of the password, salted with
    /// the SHA-256 of the given salt (the user name), in Base64. The same password and salt always
    /// give the same hash, so a stored hash can be compared with a new one.
    /// </summary>
    public sealed class PasswordManager
    {
        private const int Iterations = 10000;
        private const int HashBytes = 32;

        private static readonly PasswordManager m_instance = new PasswordManager();

        private PasswordManager()
        {
        }

        public static PasswordManager Instance
        {
            get { return m_instance; }
        }

        public string GeneratePasswordHash(string plainTextPassword, string salt)
        {
            byte[] saltBytes;
            using (SHA256 sha = SHA256.Create())
            {
                saltBytes = sha.ComputeHash(Encoding.UTF8.GetBytes(salt ?? string.Empty));
            }
            using (Rfc2898DeriveBytes kdf = new Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(plainTextPassword ?? string.Empty), saltBytes, Iterations))
            {
                return Convert.ToBase64String(kdf.GetBytes(HashBytes));
            }
        }

        public bool IsPasswordMatch(string password, string salt, string passwordHash)
        {
            return !string.IsNullOrEmpty(passwordHash) && GeneratePasswordHash(password, salt) == passwordHash;
        }
    }
}
