using System;
using System.IO;
using System.Net;
using System.Text;

namespace DorvaTec.Tools 
{
    /// <summary>
    /// Métodos para el manejo de la comunicación hypertext entre aplicaciones y servidores
    /// </summary>
    public class Http
    {
        /// <summary>
        /// Metodo de descarga de los recursos de manera estándar desde un servicio web (http/https)
        /// </summary>
        public static void Download(String url, String path, out Exception error)
        {
            try
            {
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
                // The file and the response are closed even when the copy fails.
                using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                {
                    if (response != null)
                        {
                        string file = Path.GetFileName(url);
                        using (FileStream fs = File.Create(Path.Combine(path, file)))
                        using (Stream reader = response.GetResponseStream())
                            reader.CopyTo(fs);
                        }
                }
                
                error = null;
            }
            catch(Exception e)
            {
                error = e;
            }
        }
    }
}
