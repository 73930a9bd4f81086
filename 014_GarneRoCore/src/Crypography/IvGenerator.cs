using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace GarneRo.Core.Crypography
{
    public static class IvGenerator
    {
        public static byte[] GenerateIv(string password)
        {
            if (password == null)
            {
                return null;
            }

            var passwordBytes = password.All(c => c <= 255)
                ? password.Select(Convert.ToByte).ToArray()
                : Encoding.UTF8.GetBytes(password);

            using (var sha512 = SHA512.Create())
            {
                return sha512.ComputeHash(passwordBytes).Skip(32).Take(16).ToArray();
            }
        }
    }
}
