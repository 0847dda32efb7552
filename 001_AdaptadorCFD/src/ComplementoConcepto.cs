/*
 * Carries a concept's complement as raw XML elements, which XmlAnyElement collects when reading
 * and writes back when serializing.
 */
using System.Xml;
using System.Xml.Serialization;

namespace AdaptadorCFD
{
    public class ComplementoConcepto
    {
        private XmlElement[] any;

        [XmlAnyElement]
        public XmlElement[] Any
        {
            get { return any; }
            set { any = value; }
        }
    }
}
