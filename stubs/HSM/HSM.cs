// Stand-in for the network HSM (hardware security module) that seals invoices with keys it keeps:
// a device that can't be had here. It opens no connection; it is set up in memory with the user,
// password and keys it accepts (Configurar, GuardarLlave), and signs with SHA-1/RSA PKCS#1 v1.5,
// as the device does.
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace HSM
{
    public class HSM
    {
        private static readonly Dictionary<string, string> Llaves = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private static string _usuario;
        private static string _contrasenia;

        private readonly string _ip;
        private readonly int _timeout;
        private bool _autenticado;

        /// <summary>
        /// The user and password that Autenticar accepts.
        /// </summary>
        public static void Configurar(string usuario, string contrasenia)
        {
            _usuario = usuario;
            _contrasenia = contrasenia;
        }

        /// <summary>
        /// Keeps the RSA private key (XML form) that SellarCadena uses for the RFC.
        /// </summary>
        public static void GuardarLlave(string rfc, string llaveXml)
        {
            Llaves[rfc] = llaveXml;
        }

        public HSM(string ip, int timeout)
        {
            _ip = ip;
            _timeout = timeout;
        }

        public void Autenticar(string usuario, string contrasenia)
        {
            _autenticado = _usuario != null && usuario == _usuario && contrasenia == _contrasenia;
            if (!_autenticado)
                throw new UnauthorizedAccessException("HSM " + _ip + ": usuario o contraseña incorrectos.");
        }

        /// <summary>
        /// The Base64 SHA-1/RSA signature of the UTF-8 text with the key kept for the RFC.
        /// </summary>
        public string SellarCadena(string cadena, string rfc, string tipo)
        {
            if (!_autenticado)
                throw new UnauthorizedAccessException("HSM " + _ip + ": sesión no autenticada.");
            string llave;
            if (!Llaves.TryGetValue(rfc, out llave))
                throw new KeyNotFoundException("HSM " + _ip + ": no hay llave de " + tipo + " para " + rfc + ".");
            using (var rsa = new RSACryptoServiceProvider())
            {
                rsa.FromXmlString(llave);
                return Convert.ToBase64String(rsa.SignData(Encoding.UTF8.GetBytes(cadena), "SHA1"));
            }
        }
    }
}
