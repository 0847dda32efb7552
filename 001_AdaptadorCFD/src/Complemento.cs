/*
 * Keeps a complement's content as raw XML elements. XmlAnyElement routes every unmapped child
 * element into Any, and ComplementoCFDI reads attributes from these elements.
 */
using System;
using System.Xml.Serialization;
using System.Xml;

namespace AdaptadorCFD
{
    [Serializable]
    public class Complemento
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
