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
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                
                if (response != null)
                    {
                    string file = Path.GetFileName(url);
                    FileStream fs = File.Create(Path.Combine(path, file));
                    Stream reader = response.GetResponseStream();
                    reader.CopyTo(fs);
                    reader.Close();
                    fs.Close();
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
