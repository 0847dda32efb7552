/*
 * Carries one fiscal regime name as the Regimen attribute. The empty constructor lets
 * XmlSerializer create instances.
 */
using System;
using System.Xml.Serialization;

namespace AdaptadorCFD
{
    [Serializable]
    public class RegimenFiscal
    {
        [XmlAttribute("Regimen")]
        public string Regimen
        {
            get; set;
        }

        public RegimenFiscal()
        {
 
        }
        public RegimenFiscal(string nombre)
        {
            this.Regimen = nombre;
        }
    }
}
