using System.Security.Cryptography;
using System.Text;

namespace DorvaTec.Tools
{
    public class Crypt
    {
        /// <summary>
        /// The MD5 hash of the text's UTF-8 bytes, as 32 lower-case hexadecimal digits.
        /// </summary>
        public string MD5(string texto)
        {
            using (var md5 = System.Security.Cryptography.MD5.Create())
            {
                var hash = new StringBuilder();
                foreach (byte b in md5.ComputeHash(Encoding.UTF8.GetBytes(texto)))
                    hash.Append(b.ToString("x2"));
                return hash.ToString();
            }
        }
    }
}
