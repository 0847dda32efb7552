using System;
using System.ComponentModel;
using System.Data;
using System.Xml.Serialization;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Schema;


namespace CFD
{
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType = true, Namespace = AddendaFE.NAMESPACE)]
    [XmlRootAttribute(Namespace = AddendaFE.NAMESPACE, IsNullable = false)]
    public class AddendaFE
    {
        private static XmlSerializer serializer;
        public const string NAMESPACE_PREFIX = "fe";
        public const string NAMESPACE = "http://www.prilatro.com.mx/AddendaFE";
        private string versionField;

        private bool crearPDFField;

        private string urlPDFField;

        private bool crearCBBField;

        private string urlCBBField;

        private string informacionExtraField;

        private bool enviarCorreoField;

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string version
        {
            get
            {
                return this.versionField;
            }
            set
            {
                this.versionField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool crearPDF
        {
            get
            {
                return this.crearPDFField;
            }
            set
            {
                this.crearPDFField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string urlPDF
        {
            get
            {
                return this.urlPDFField;
            }
            set
            {
                this.urlPDFField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool crearCBB
        {
            get
            {
                return this.crearCBBField;
            }
            set
            {
                this.crearCBBField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string urlCBB
        {
            get
            {
                return this.urlCBBField;
            }
            set
            {
                this.urlCBBField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string informacionExtra
        {
            get
            {
                return this.informacionExtraField;
            }
            set
            {
                this.informacionExtraField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool enviarCorreo
        {
            get
            {
                return this.enviarCorreoField;
            }
            set
            {
                this.enviarCorreoField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool enviarCorreoSpecified
        {
            get
            {
                return this.enviarCorreoFieldSpecified;
            }
            set
            {
                this.enviarCorreoFieldSpecified = value;
            }
        }

        private bool enviarCorreoFieldSpecified;

        private string correosField;

        private string noComprobanteField;

        private string tipoDeComprobanteField;

        public DorvaTec.Tools.Database db;

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string correos
        {
            get
            {
                return this.correosField;
            }
            set
            {
                this.correosField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string noComprobante
        {
            get
            {
                return this.noComprobanteField;
            }
            set
            {
                this.noComprobanteField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string tipoDeComprobante
        {
            get
            {
                return this.tipoDeComprobanteField;
            }
            set
            {
                this.tipoDeComprobanteField = value;
            }
        }

        private static XmlSerializer Serializer
        {
            get
            {


                if (serializer == null)
                {
                    serializer = new XmlSerializer(typeof(AddendaFE), AddendaFE.NAMESPACE);
                }
                return serializer;
            }
        }



        public AddendaFE()
        {
        }
        /// <summary>
        /// Crear addenda con preprocesamiento
        /// </summary>
        public AddendaFE(int IdComprobante)
        {
            CargarDatosAddendaFE(IdComprobante);
        }
        private bool CargarDatosAddendaFE(int IdComprobante)
        {
            db = new DorvaTec.Tools.Database();
            string sSQL = "SELECT top 100 TC.Descripcion [TipoCFD], C.InformacionExtra [InfoExtra], C.NoComprobante [NoComprobante], C.ReceptorEmail  FROM Comprobante C " +
                            " Inner Join TblTipoComprobante TC on TC.pkTipoComprobanteId=C.fkTipoComprobanteId " +
                            " WHERE C.pkComprobanteId =" + IdComprobante.ToString();
            DataRowView drAux = db.GetRowView(sSQL);

            if (drAux != null)
            {
                this.versionField = "1.0";
                this.tipoDeComprobanteField = drAux["TipoCFD"].ToString();
                this.informacionExtraField = drAux["InfoExtra"].ToString();
                this.noComprobanteField = drAux["NoComprobante"].ToString();
                this.correosField = drAux["ReceptorEmail"].ToString();
                return true;
            }

            return false;
        }
        /// <summary>
        /// Serializes current AddendaFE object into an XML document
        /// </summary>
        /// <returns>string XML value</returns>
        public virtual string Serialize()
        {
            StreamReader streamReader = null;
            MemoryStream memoryStream = null;
            try
            {
                XmlSerializerNamespaces ns = new XmlSerializerNamespaces();//If not declare, it creates two namespaces on root, this method generate one namespace to make the cover legal on SAT request
                ns.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");
                ns.Add(NAMESPACE_PREFIX, NAMESPACE);

                memoryStream = new MemoryStream();
                Serializer.Serialize(memoryStream, this, ns);
                memoryStream.Seek(0, SeekOrigin.Begin);
                streamReader = new StreamReader(memoryStream, new UTF8Encoding(false));

                System.Xml.XmlDocument xmlDocument = new System.Xml.XmlDocument();
                xmlDocument.LoadXml(streamReader.ReadToEnd());
                return xmlDocument.DocumentElement.OuterXml;
            }
            finally
            {
                if (streamReader != null)
                    streamReader.Dispose();
                if (memoryStream != null)
                    memoryStream.Dispose();
            }
        }
        /// <summary>
        /// Deserializes workflow markup into an AddendaFE object
        /// </summary>
        /// <param name="xml">string workflow markup to deserialize</param>
        /// <param name="obj">Output AddendaFE object</param>
        /// <param name="exception">output Exception value if deserialize failed</param>
        /// <returns>true if this XmlSerializer can deserialize the object; otherwise, false</returns>
        public static bool Deserialize(string xml, out AddendaFE obj, out System.Exception exception)
        {
            exception = null;
            obj = null;
            try
            {
                obj = Deserialize(xml);
                return true;
            }
            catch (System.Exception ex)
            {
                exception = ex;
                return false;
            }
        }

        public static bool Deserialize(string xml, out AddendaFE obj)
        {
            System.Exception exception = null;
            return Deserialize(xml, out obj, out exception);
        }

        public static AddendaFE Deserialize(string xml)
        {
            StringReader stringReader = null;
            try
            {
                stringReader = new StringReader(xml);
                return ((AddendaFE)(Serializer.Deserialize(XmlReader.Create(stringReader))));
            }
            finally
            {
                if (stringReader != null)
                    stringReader.Dispose();
            }
        }

        /// <summary>
        /// Serializes current AddendaFE object into file
        /// </summary>
        /// <param name="fileName">full path of outupt xml file</param>
        /// <param name="exception">output Exception value if failed</param>
        /// <returns>true if can serialize and save into file; otherwise, false</returns>
        public virtual bool SaveToFile(string fileName, out System.Exception exception)
        {
            exception = null;
            try
            {
                SaveToFile(fileName);
                return true;
            }
            catch (System.Exception e)
            {
                exception = e;
                return false;
            }
        }

        public virtual void SaveToFile(string fileName)
        {
            StreamWriter streamWriter = null;
            try
            {
                string xmlString = Serialize();
                FileInfo xmlFile = new FileInfo(fileName);

                streamWriter = xmlFile.CreateText();
                streamWriter.WriteLine(xmlString);
                streamWriter.Close();
            }
            finally
            {
                if (streamWriter != null)
                    streamWriter.Dispose();
            }
        }

        /// <summary>
        /// Deserializes xml markup from file into an AddendaFE object
        /// </summary>
        /// <param name="fileName">string xml file to load and deserialize</param>
        /// <param name="obj">Output AddendaFE object</param>
        /// <param name="exception">output Exception value if deserialize failed</param>
        /// <returns>true if this XmlSerializer can deserialize the object; otherwise, false</returns>
        public static bool LoadFromFile(string fileName, out AddendaFE obj, out System.Exception exception)
        {
            exception = null;
            obj = null;
            try
            {
                obj = LoadFromFile(fileName);
                return true;
            }
            catch (System.Exception ex)
            {
                exception = ex;
                return false;
            }
        }

        public static bool LoadFromFile(string fileName, out AddendaFE obj)
        {
            System.Exception exception = null;
            return LoadFromFile(fileName, out obj, out exception);
        }

        public static AddendaFE LoadFromFile(string fileName)
        {
            FileStream file = null;
            StreamReader sr = null;
            try
            {
                file = new FileStream(fileName, FileMode.Open, FileAccess.Read);
                sr = new StreamReader(file);
                string xmlString = sr.ReadToEnd();
                sr.Close();
                file.Close();

                return Deserialize(xmlString);
            }
            finally
            {
                if (file != null)
                    file.Dispose();
                if (sr != null)
                    sr.Dispose();
            }
        }

  
    }
}
