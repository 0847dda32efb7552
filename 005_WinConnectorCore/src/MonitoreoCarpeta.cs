using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Threading;

namespace WinConnector.Core
{
    public delegate void ArchivoLiberadoEventHandler();
    public delegate void ErrorMonitoreoEventHandler(object error);

    /// <summary>
    /// Watches a folder for files created in it or moved into it. Each file is handed on one at a
    /// time: once it can be opened and has stopped growing, Archivo holds its full path and
    /// ArchivoLiberado is raised; a file still locked after TiempoMaximoEsperaSegundos raises Error
    /// with an ArchivoException instead.
    /// </summary>
    public class MonitoreoCarpeta
    {
        private const int PAUSA_MILISEGUNDOS = 250;
        private readonly string _carpeta;
        private readonly BlockingCollection<string> _cola = new BlockingCollection<string>();
        private readonly HashSet<string> _enCola = new HashSet<string>();
        private FileSystemWatcher _vigilante;

        public event ArchivoLiberadoEventHandler ArchivoLiberado;
        public event ErrorMonitoreoEventHandler Error;

        public int TiempoMaximoEsperaSegundos { get; set; }

        /// <summary>
        /// Full path of the file being handed on.
        /// </summary>
        public string Archivo { get; private set; }

        public MonitoreoCarpeta(string carpeta)
        {
            _carpeta = carpeta;
            TiempoMaximoEsperaSegundos = 20;
        }

        public void IniciarMonitoreo()
        {
            new Thread(Entregar) { IsBackground = true, Name = "MonitoreoCarpeta " + _carpeta }.Start();
            _vigilante = new FileSystemWatcher(_carpeta);
            _vigilante.Created += (o, e) => Encolar(e.FullPath);
            _vigilante.Renamed += (o, e) => Encolar(e.FullPath);
            _vigilante.EnableRaisingEvents = true;
        }

        private void Encolar(string ruta)
        {
            lock (_enCola)
            {
                if (!_enCola.Add(ruta))
                    return;
            }
            _cola.Add(ruta);
        }

        private void Entregar()
        {
            foreach (string ruta in _cola.GetConsumingEnumerable())
            {
                lock (_enCola)
                {
                    _enCola.Remove(ruta);
                }
                try
                {
                    if (!EsperarLiberacion(ruta))
                    {
                        if (File.Exists(ruta) && Error != null)
                            Error(new ArchivoException("El archivo continúa bloqueado después de " + TiempoMaximoEsperaSegundos + " segundos de espera.", ruta, "721"));
                        continue;
                    }
                    Archivo = ruta;
                    if (ArchivoLiberado != null)
                        ArchivoLiberado();
                }
                catch (Exception ex)
                {
                    if (Error != null)
                        Error(ex);
                }
            }
        }

        /// <summary>
        /// True once the file opens for exclusive use with the same size and date twice in a row;
        /// false when it is gone or the wait runs out.
        /// </summary>
        private bool EsperarLiberacion(string ruta)
        {
            // The wait always leaves room for two readings, even when it is set to 0.
            DateTime limite = DateTime.Now.AddSeconds(TiempoMaximoEsperaSegundos).AddMilliseconds(2 * PAUSA_MILISEGUNDOS);
            string anterior = null;
            do
            {
                if (!File.Exists(ruta))
                    return false;
                try
                {
                    using (new FileStream(ruta, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                    {
                    }
                    var info = new FileInfo(ruta);
                    string actual = info.Length + "|" + info.LastWriteTimeUtc.Ticks;
                    if (actual == anterior)
                        return true;
                    anterior = actual;
                }
                catch (IOException)
                {
                    anterior = null;
                }
                Thread.Sleep(PAUSA_MILISEGUNDOS);
            } while (DateTime.Now < limite);
            return false;
        }
    }
}
