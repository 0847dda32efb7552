using System.Xml.Serialization;
using System;
using System.IO;

namespace AdaptadorCFD
{
    /// <summary>
    /// Picks the reader by trying XML first and plain text second, so a document accepted as XML
    /// never reaches the text parser.
    /// </summary>
    public class ArchivoFactory
    {
        /// <summary>
        /// Obtiene un archivo a partir de una clase IArchivo dependiendo del tipo de comprobante se sabe
        /// como procesarlo
        /// </summary>
        /// <param name="datos">Los datos del archivo</param>
        /// <returns>Un archivo que debe implementar la interfaz IArchivo</returns>
        public static IArchivo ObtenerArchivo(string datos)
        {
            IArchivo archivo = new ArchivoXML();

            if (archivo.EsTipoArchivo(datos))
            {
                archivo.DeserializarComprobante(datos);
                return archivo;
            }

            archivo = new ArchivoTXT();
            if (archivo.EsTipoArchivo(datos))
            {
                archivo.DeserializarComprobante(datos);
                return archivo;
            }

            // Reached only when neither reader recognizes the input.
            throw new ArgumentException("Este archivo no contiene un comprobante o no esta correctamente formado");
        }

        /// <summary>
        /// The stream is wrapped in a reader that is not disposed here, so the caller keeps
        /// ownership of the stream.
        /// </summary>
        public static IArchivo ObtenerArchivo(Stream datos)
        {
            return ObtenerArchivo(new StreamReader(datos));
        }

        /// <summary>
        /// The reader is read once, so each type check gets the whole text.
        /// </summary>
        public static IArchivo ObtenerArchivo(TextReader datos)
        {
            return ObtenerArchivo(datos.ReadToEnd());
        }
    }
}
