using System.IO;

namespace WinConnector.Core
{
    /// <summary>
    /// Writes the service's output files.
    /// </summary>
    public static class ManejoArchivo
    {
        /// <summary>
        /// Creates the folder that will hold the file (the template may name subfolders).
        /// </summary>
        public static void CrearDirectorios(string rutaArchivo)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(rutaArchivo));
        }

        public static string CrearArchivo(string carpeta, string nombre, string contenido)
        {
            string ruta = Path.Combine(carpeta, nombre);
            CrearDirectorios(ruta);
            File.WriteAllText(ruta, contenido);
            return ruta;
        }

        public static string CrearArchivo(string carpeta, string nombre, byte[] contenido)
        {
            string ruta = Path.Combine(carpeta, nombre);
            CrearDirectorios(ruta);
            File.WriteAllBytes(ruta, contenido);
            return ruta;
        }

        /// <summary>
        /// Writes the image as nombre.png in carpeta.
        /// </summary>
        public static void GenerarImagen(string carpeta, string nombre, byte[] imagen)
        {
            CrearArchivo(carpeta, nombre + ".png", imagen);
        }
    }
}
