/*
 * Holds name and value pairs as XML for the t_CamposAdicionales schema type. CamposAdicionales
 * wraps a list of CampoAdicional items, and each item writes its name and value as attributes.
 */
#pragma warning disable
namespace AdaptadorCFD
{
    using System.Xml.Serialization;
    using System;


    [SerializableAttribute()]
    [XmlTypeAttribute("t_CamposAdicionales")]
    public class CamposAdicionales
    {
        private CampoAdicional[] items;

        /// <summary>
        /// Each array entry becomes a CampoAdicional element, and because IsNullable is true, a
        /// null entry is written as a nil element instead of being skipped.
        /// </summary>
        [XmlArrayItemAttribute("CampoAdicional", IsNullable = true)]
        public CampoAdicional[] CampoAdicional
        {
            get
            {
                return this.items;
            }
            set
            {
                this.items = value;
            }
        }
    }

    [SerializableAttribute()]
    public class CampoAdicional
    {

        private string nombreDelCampoField;

        private string valorDelCampoField;

        /// <summary>
        /// Written as the nombreDelCampo attribute, and its partner property as valorDelCampo.
        /// </summary>
        [XmlAttributeAttribute("nombreDelCampo")]
        public string NombreDelCampo
        {
            get
            {
                return this.nombreDelCampoField;
            }
            set
            {
                this.nombreDelCampoField = value;
            }
        }

        [XmlAttributeAttribute("valorDelCampo")]
        public string ValorDelCampo
        {
            get
            {
                return this.valorDelCampoField;
            }
            set
            {
                this.valorDelCampoField = value;
            }
        }
    }
}
