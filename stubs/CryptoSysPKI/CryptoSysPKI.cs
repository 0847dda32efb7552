// Stand-in for CryptoSysPKI, a commercial cryptography library that no package registry serves.
// Only the members that 002_CFD calls are here, doing the real work with .NET's own cryptography.
// As the callers expect, a failure gives an empty array (or 0 / an empty key string), not an
// exception.
using System;
using System.Linq;
using System.Numerics;
using System.Security.Cryptography;

namespace CryptoSysPKI
{
    public enum HashAlgorithm
    {
        Sha1,
        Sha256
    }

    public static class Hash
    {
        public static byte[] BytesFromBytes(byte[] data, HashAlgorithm algoritmo)
        {
            try
            {
                using (var hash = algoritmo == HashAlgorithm.Sha1 ? (System.Security.Cryptography.HashAlgorithm)SHA1.Create() : SHA256.Create())
                    return hash.ComputeHash(data);
            }
            catch (Exception)
            {
                return new byte[0];
            }
        }
    }

    public static class Rsa
    {
        // DER prefixes of the PKCS#1 v1.5 DigestInfo for each digest.
        private static readonly byte[] PrefijoSha1 = { 0x30, 0x21, 0x30, 0x09, 0x06, 0x05, 0x2b, 0x0e, 0x03, 0x02, 0x1a, 0x05, 0x00, 0x04, 0x14 };
        private static readonly byte[] PrefijoSha256 = { 0x30, 0x31, 0x30, 0x0d, 0x06, 0x09, 0x60, 0x86, 0x48, 0x01, 0x65, 0x03, 0x04, 0x02, 0x01, 0x05, 0x00, 0x04, 0x20 };

        /// <summary>
        /// The key string used by the other members: the key's own XML form, checked to load.
        /// With excludePrivateParams only the public part is kept. Empty when the XML is no key.
        /// </summary>
        public static string FromXMLString(string xmlString, bool excludePrivateParams)
        {
            try
            {
                using (var rsa = new RSACryptoServiceProvider())
                {
                    rsa.FromXmlString(xmlString);
                    return rsa.ToXmlString(!excludePrivateParams);
                }
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// The length of the key's modulus in bytes, or 0 for a key string that is no key.
        /// </summary>
        public static int KeyBytes(string intKeyString)
        {
            RSAParameters? parametros = Parametros(intKeyString, false);
            return parametros == null ? 0 : parametros.Value.Modulus.Length;
        }

        /// <summary>
        /// EMSA-PKCS1-v1_5: 00 01 FF..FF 00 DigestInfo, as long as the key.
        /// </summary>
        public static byte[] EncodeDigestForSignature(int keyBytes, byte[] digest, HashAlgorithm algoritmo)
        {
            byte[] prefijo = algoritmo == HashAlgorithm.Sha1 ? PrefijoSha1 : PrefijoSha256;
            int relleno = keyBytes - prefijo.Length - digest.Length - 3;
            if (digest.Length != (algoritmo == HashAlgorithm.Sha1 ? 20 : 32) || relleno < 8)
                return new byte[0];
            return new byte[] { 0x00, 0x01 }.Concat(Enumerable.Repeat((byte)0xFF, relleno)).Concat(new byte[] { 0x00 })
                .Concat(prefijo).Concat(digest).ToArray();
        }

        /// <summary>
        /// The raw RSA private-key operation, data^d mod n, as long as the key.
        /// </summary>
        public static byte[] RawPrivate(byte[] data, string intKeyString)
        {
            RSAParameters? parametros = Parametros(intKeyString, true);
            if (parametros == null || data.Length != parametros.Value.Modulus.Length)
                return new byte[0];
            BigInteger n = Entero(parametros.Value.Modulus);
            BigInteger m = Entero(data);
            if (m >= n)
                return new byte[0];
            byte[] resultado = BigInteger.ModPow(m, Entero(parametros.Value.D), n).ToByteArray().Reverse().SkipWhile(b => b == 0).ToArray();
            return new byte[data.Length - resultado.Length].Concat(resultado).ToArray();
        }

        private static RSAParameters? Parametros(string intKeyString, bool privada)
        {
            try
            {
                using (var rsa = new RSACryptoServiceProvider())
                {
                    rsa.FromXmlString(intKeyString);
                    return rsa.ExportParameters(privada);
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        // An unsigned big-endian number.
        private static BigInteger Entero(byte[] bigEndian)
        {
            return new BigInteger(bigEndian.Reverse().Concat(new byte[] { 0 }).ToArray());
        }
    }
}
