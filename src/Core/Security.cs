/*
 * Hashes passwords with PBKDF2 via Rfc2898DeriveBytes (16-byte random salt, 32-byte output, both
 * Base64), and checks a password by recomputing the hash and comparing it with the stored one.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace Zenretra.Core
{
    public static class Security
    {
        private const int Iterations = 100000;

        public static string NewSalt()
        {
            byte[] s = new byte[16];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create()) rng.GetBytes(s);
            return Convert.ToBase64String(s);
        }

        /// <summary>
        /// Changing Iterations stops every previously stored hash from verifying, because Verify
        /// recomputes with the current count.
        /// </summary>
        public static string Hash(string password, string salt)
        {
            using (Rfc2898DeriveBytes pbkdf = new Rfc2898DeriveBytes(password ?? string.Empty, Convert.FromBase64String(salt), Iterations))
                return Convert.ToBase64String(pbkdf.GetBytes(32));
        }

        public static bool Verify(string password, string salt, string hash)
        {
            string h = Hash(password, salt);
            // A length mismatch returns at once; otherwise every character is compared before the
            // result is decided.
            if (h.Length != hash.Length) return false;
            int diff = 0;
            for (int i = 0; i < h.Length; i++) diff |= h[i] ^ hash[i];   // constant time
            return diff == 0;
        }
    }
}
