using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace AdaptadorCFD
{
    /// <summary>
    /// Reads pipe-delimited text invoices. Writing them back is not supported.
    /// </summary>
    public class ArchivoTXT : Archivo
    {
        /// <summary>
        /// Holds the errors from the last failed deserialization. A later successful call does not
        /// clear it.
        /// </summary>
        private List<string> errores;

        public List<string> Errores
        {
            get { return errores; }
            set { errores = value; }
        }

        /// <summary>
        /// Verifica si la cadena dada es de este tipo de archivo.
        /// </summary>
        /// <param name="datos">Una cadena de datos.</param>
        /// <returns>Verdadero si es de tipo de archivo de este tipo.</returns>
        public override bool EsTipoArchivo(System.IO.TextReader datos)
        {
            Regex expresionTop = new Regex("^(\\|(\\w*\\W*)*)+$");
            string cadenaLeida = datos.ReadToEnd();
            try
            {
                return System.Text.RegularExpressions.Regex.IsMatch(cadenaLeida.ToUpperInvariant(), expresionTop.ToString(), RegexOptions.IgnoreCase | RegexOptions.Multiline);
            }
            catch (Exception)
            {
                // This fallback runs only if the regex call throws. It then accepts the input when
                // its first character is a pipe. An empty input throws IndexOutOfRangeException
                // here.
                if (cadenaLeida.ToUpperInvariant()[0].Equals('|'))
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Deserializa una cadena en un comprobante fiscal.
        /// </summary>
        /// <param name="datos">Datos a deserializar.</param>
        public override void DeserializarComprobante(System.IO.TextReader datos)
        {
            DeserializarComprobante(datos, true);
        }

        /// <summary>
        /// Deserializa una cadena en un comprobante fiscal.
        /// </summary>
        /// <param name="datos">Datos a deserializar.</param>
        /// <param name="validar">Si se desea validar o no la cadena antes de deserializar.</param>
        public override void DeserializarComprobante(System.IO.TextReader datos, bool validar)
        {
            CFDTXTFormatter cfdFormatter;
            string cadenaLeida = datos.ReadToEnd();
            // The text is re-encoded as UTF-8 into a stream because the formatter reads from a
            // stream.
            StreamReader streamLeido = new StreamReader(new MemoryStream(new UTF8Encoding().GetBytes(cadenaLeida)));
            try
            {
                cfdFormatter = new CFDTXTFormatter();
                // On a CFDTXTException, the errors are kept and the existing comprobante is left
                // unchanged. Other exceptions propagate.
                this.comprobante = (ComprobanteDotnetXML)cfdFormatter.Deserialize(streamLeido);
            }
            catch (CFDTXTException cfdtxt)
            {
                this.errores = cfdtxt.Errores;
            }
        }

        /// <summary>
        /// Serializa el comprobante que se encuentra en la propiedad Comprobante del archivo actual.
        /// </summary>
        /// <param name="escritor"></param>
        public override void SerializarComprobante(System.IO.TextWriter escritor)
        {
            throw new NotSupportedException();
        }
    }
}
