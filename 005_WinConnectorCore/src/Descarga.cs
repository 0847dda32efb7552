using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Xml.Serialization;

namespace WinConnector.Core
{
    /// <summary>
    /// The queue of files (PDFs) to download: the service adds to it, its timer downloads what it
    /// holds, and the queue is saved when the service stops and loaded when it starts.
    /// </summary>
    public class Descarga
    {
        public class Elemento
        {
            public string Url { get; set; }
            public string Ruta { get; set; }
        }

        private static readonly List<Elemento> Cola = new List<Elemento>();
        private static readonly object Descargando = new object();
        private static volatile bool _detener;

        public static void Agregar(string url, string ruta)
        {
            lock (Cola)
            {
                Cola.Add(new Elemento { Url = url, Ruta = ruta });
            }
        }

        public static int Contador()
        {
            lock (Cola)
            {
                return Cola.Count;
            }
        }

        /// <summary>
        /// True stops a running download after its current file; false lets downloads run again.
        /// </summary>
        public static void Detener(bool detener)
        {
            _detener = detener;
        }

        /// <summary>
        /// Downloads every queued file; a file that fails stays queued for the next time. When a
        /// previous tick is still downloading, this one does nothing.
        /// </summary>
        public static void Descargar()
        {
            if (!Monitor.TryEnter(Descargando))
                return;
            try
            {
                List<Elemento> pendientes;
                lock (Cola)
                {
                    pendientes = Cola.ToList();
                }
                foreach (Elemento elemento in pendientes)
                {
                    if (_detener)
                        break;
                    try
                    {
                        using (var cliente = new WebClient())
                        {
                            File.WriteAllBytes(elemento.Ruta, cliente.DownloadData(elemento.Url));
                        }
                        lock (Cola)
                        {
                            Cola.Remove(elemento);
                        }
                        Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " Archivo descargado: " + elemento.Ruta);
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " No se pudo descargar " + elemento.Url + ": " + ex.Message);
                    }
                }
            }
            finally
            {
                Monitor.Exit(Descargando);
            }
        }

        /// <summary>
        /// Writes the queue to obtenerNombreFichero().
        /// </summary>
        public static void Guardar()
        {
            lock (Cola)
            {
                using (var archivo = new StreamWriter(obtenerNombreFichero(), false))
                {
                    new XmlSerializer(typeof(List<Elemento>)).Serialize(archivo, Cola);
                }
            }
        }

        /// <summary>
        /// The queue becomes the one last saved by Guardar; without a saved file it is left as it is.
        /// </summary>
        public static void Cargar()
        {
            if (!File.Exists(obtenerNombreFichero()))
                return;
            lock (Cola)
            {
                using (var archivo = new StreamReader(obtenerNombreFichero()))
                {
                    var guardada = (List<Elemento>)new XmlSerializer(typeof(List<Elemento>)).Deserialize(archivo);
                    Cola.Clear();
                    Cola.AddRange(guardada);
                }
            }
        }

        /// <summary>
        /// The file that keeps the queue, beside the program.
        /// </summary>
        public static string obtenerNombreFichero()
        {
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ColaDescargas.xml");
        }
    }
}
