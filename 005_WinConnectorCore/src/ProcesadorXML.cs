using System.Xml;

namespace WinConnector.Core
{
    /// <summary>
    /// Reads the values that name a processed file from a stamped CFDI 3.3.
    /// </summary>
    public interface IProcesadorXML
    {
        void AsignarXML(string xml);
        string ObtenerValor(string clave);
        string ObtenerValor(string clave, string valorPorDefecto);
    }

    public class ProcesadorXML : IProcesadorXML
    {
        private XmlDocument _xml;

        public void AsignarXML(string xml)
        {
            _xml = new XmlDocument { XmlResolver = null };
            _xml.LoadXml(xml);
        }

        /// <summary>
        /// The value for a template variable ([@EMISOR], [@RECEPTOR], [@SERIE], [@FOLIO], [@TIPO],
        /// [@UUID]) or FECHA; an empty string when the CFDI lacks it.
        /// </summary>
        public string ObtenerValor(string clave)
        {
            return ObtenerValor(clave, string.Empty);
        }

        public string ObtenerValor(string clave, string valorPorDefecto)
        {
            string ruta;
            switch (clave.ToUpper())
            {
                case Configuracion.VARIABLE_RFC_EMISOR: ruta = "/*/*[local-name()='Emisor']/@Rfc"; break;
                case Configuracion.VARIABLE_RFC_RECEPTOR: ruta = "/*/*[local-name()='Receptor']/@Rfc"; break;
                case Configuracion.VARIABLE_SERIE: ruta = "/*/@Serie"; break;
                case Configuracion.VARIABLE_FOLIO: ruta = "/*/@Folio"; break;
                case Configuracion.VARIABLE_TIPO: ruta = "/*/@TipoDeComprobante"; break;
                case Configuracion.VARIABLE_UUID: ruta = "/*/*[local-name()='Complemento']/*[local-name()='TimbreFiscalDigital']/@UUID"; break;
                case Configuracion.CAMPO_XML_FECHA: ruta = "/*/@Fecha"; break;
                default: return valorPorDefecto;
            }
            XmlNode valor = _xml.SelectSingleNode(ruta);
            return valor == null || string.IsNullOrEmpty(valor.Value) ? valorPorDefecto : valor.Value;
        }
    }
}
