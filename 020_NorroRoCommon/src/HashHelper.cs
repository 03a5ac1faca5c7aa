/*
 * Returns the MD5 digest of a string or a stream as 32 uppercase hexadecimal characters, two per
 * byte via "X2".
 */
namespace NorroRo.Common
{
    using System.IO;
    using System.Security.Cryptography;
    using System.Text;

    public class HashHelper
    {
        public static string CreateMD5(string input)
        {
            using MD5 md5 = MD5.Create();

            // Encoding.ASCII replaces each non-ASCII character with '?' before hashing, so such
            // text hashes as its '?' form.
            byte[] inputBytes = Encoding.ASCII.GetBytes(input);
            byte[] hashBytes = md5.ComputeHash(inputBytes);
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < hashBytes.Length; i++)
            {
                sb.Append(hashBytes[i].ToString("X2"));
            }
            return sb.ToString();
        }

        public static string CreateMD5(Stream file)
        {
            using MD5 md5 = MD5.Create();

            // Hashes from the stream's current position to its end and leaves the stream open for
            // the caller.
            byte[] hashBytes = md5.ComputeHash(file);
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < hashBytes.Length; i++)
            {
                sb.Append(hashBytes[i].ToString("X2"));
            }
            return sb.ToString();
        }
    }
}
