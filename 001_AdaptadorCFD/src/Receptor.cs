using System;
using System.Xml.Serialization;

namespace AdaptadorCFD
{
    /// <summary>
    /// Datos complementarios para el cliente
    /// </summary>
    public abstract class Receptor
    {
        private string rfc;
        /// <summary>
        /// Protected so that derived receivers can set it directly.
        /// </summary>
        protected string nombre;

        /// <summary>
        /// Expresión del Registro Federal de Contribuyentes correspondiente al Cliente.
        /// </summary>
        [XmlAttribute("rfc")]
        public string RFC
        {
            get { return rfc; }
            set { rfc = value; }
        }

        /// <summary>
        /// Nombre del cliente.
        /// </summary>
        [XmlAttribute("nombre")]
        public string Nombre
        {
            get { return nombre; }
            set { nombre = value; }
        }
    }

    /// <summary>
    /// Datos complementarios para el cliente.
    /// </summary>
    [Serializable]
    public class ReceptorSAT : Receptor
    {
        private Ubicacion domicilio;

        /// <summary>
        /// Información referente al domicilio del receptor.
        /// </summary>
        [XmlElement("Domicilio")]
        public Ubicacion Domicilio
        {
            get { return domicilio; }
            set { domicilio = value; }
        }

        /// <summary>
        /// Creates an empty Domicilio. Conversion copies the address into this object and would
        /// throw NullReferenceException if it were null.
        /// </summary>
        public ReceptorSAT() :
            base()
        {
            Domicilio = new Ubicacion();
        }
    }

    /// <summary>
    /// Datos complementarios para el cliente.
    /// </summary>
    [Serializable]
    public class ReceptorDotnetXML : Receptor
    {
        private UbicacionReceptorGeneral domicilio;

        /// <summary>
        /// Información referente al domicilio del receptor.
        /// </summary>
        [XmlElement("Domicilio")]
        public UbicacionReceptorGeneral Domicilio
        {
            get { return domicilio; }
            set { domicilio = value; }
        }

        /// <summary>
        /// Creates an empty Domicilio, for the same reason as in ReceptorSAT.
        /// </summary>
        public ReceptorDotnetXML() :
            base()
        {
            Domicilio = new UbicacionReceptorGeneral();
        }
    }
}
