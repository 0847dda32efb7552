/*
 * Carries four text values that XmlSerializer writes as the attributes version, noAutorizacion,
 * fechaAutorizacion and leyenda on whichever element holds this object. A null property is left
 * out of the output, and each setter stores its value unchanged.
 */
using System;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace AdaptadorCFD {
    public class ComplementoDonatarias {

        private string version;

        private string noAutorizacion;

        /// <summary>
        /// Kept as a string, so nothing here parses or formats a date: the attribute text is
        /// exactly what a caller assigned or what the XML contained.
        /// </summary>
        private string fechaAutorizacion;

        private string leyenda;

        [System.Xml.Serialization.XmlAttribute("version")]
        public string Version {
            get {
                return this.version;
            }
            set {
                this.version = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("noAutorizacion")]
        public string NoAutorizacion {
            get {
                return this.noAutorizacion;
            }
            set {
                this.noAutorizacion = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("fechaAutorizacion")]
        public string FechaAutorizacion {
            get {
                return this.fechaAutorizacion;
            }
            set {
                this.fechaAutorizacion = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("leyenda")]
        public string Leyenda {
            get {
                return this.leyenda;
            }
            set {
                this.leyenda = value;
            }
        }
    }
}
