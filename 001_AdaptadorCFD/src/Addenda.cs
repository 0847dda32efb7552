/*
 * Holds an addenda as raw XML. XmlAnyElement puts every child element the serializer cannot map
 * into Any, and writes those elements back out.
 */
using System.Xml.Serialization;
using System.Xml;

namespace AdaptadorCFD
{
    public class Addenda
    {
        private XmlElement[] any;

        [XmlAnyElement]
        public XmlElement[] Any
        {
            get
            {
                return this.any;
            }
            set
            {
                this.any = value;
            }
        }
    }
}
