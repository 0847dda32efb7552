using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace WinConnector.Core
{
    public class ArchivoCarpeta
    {
        /// <summary>
        /// Holds a full path, while Texto holds the label shown for it.
        /// </summary>
        public string Valor { get; set; }
        public string Texto { get; set; }


        public ArchivoCarpeta(string valor, string texto)
        {
            Valor = valor;
            Texto = texto;
        }

        //especial para emisor
        public static List<ArchivoCarpeta> ObtenerCarpetasEmisor(string carpetaProcesados)
        {
            List<ArchivoCarpeta> carpetas = new List<ArchivoCarpeta>();
            carpetas.Add(new ArchivoCarpeta(carpetaProcesados, "Todos"));
            //obtener las subcarpetas
            DirectoryInfo di = new DirectoryInfo(carpetaProcesados);
            // Only direct subfolders; lowercasing also skips "CBB" or "Cbb".
            foreach (var d in di.GetDirectories().Where(c => c.Name.ToLower() != "cbb"))
            {
                carpetas.Add(new ArchivoCarpeta(d.FullName, d.Name)); 
            }
            return carpetas;

        }

        //dado un directorio, lista todos los archivos xml, incluyendo los de sus subcarpetas
        public static List<ArchivoCarpeta> ObtenerComprobantes(ArchivoCarpeta carpeta)
        {
            List<ArchivoCarpeta> comprobantes = new List<ArchivoCarpeta>();
            // A null folder yields an empty list.
            if (carpeta != null)
            {
                //obtener archivos
                DirectoryInfo dir = new DirectoryInfo(carpeta.Valor);
                // Searches nested folders too, ordered by creation time descending.
                foreach (var f in dir.GetFiles("*.xml", SearchOption.AllDirectories).OrderByDescending(a => a.CreationTime))
                {
                    comprobantes.Add(new ArchivoCarpeta(f.FullName, f.Name));
                }
            }
            return comprobantes;
        }
    }
}
