/*
 * Base type for a comprobante whose header values are XmlSerializer attributes, plus static
 * helpers that check raw XML text. EsTipoComprobante reads the whole reader, loads it into an
 * XmlDocument, and reports whether the text deserializes into the given type; any failure gives
 * false. For that check, documents whose version is 2.0 or 3.0 use the 3-1 mapping.
 * ProbarXMLValido validates text against one XSD and throws on the first validation event it
 * receives. ProbarXml is an empty virtual hook.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Xml.Xsl;

namespace AdaptadorCFD
{
  
  public abstract class ComprobanteBase {
    static int _error = 0;    
    
    private string version;
    private string serie;
    /// <summary>
    /// XmlSerializer writes and reads this DateTime in xs:dateTime text form.
    /// </summary>
    private DateTime fecha;
    private string formaDePago;
    private string condicionesDePago;

    private decimal subTotal;
    private decimal descuento;
    private string motivoDescuento;
    private decimal total;
    private string metodoDePago;

    [XmlAttribute("version")]
    public string Version {
      get { return version; }
      set { version = value; }
    }

    [XmlAttribute("serie")]
    public string Serie {
      get { return serie; }
      set { serie = value; }
    }

    [XmlAttribute("fecha")]
    public DateTime Fecha {
      get { return fecha; }
      set { fecha = value; }
    }

    [XmlAttribute("formaDePago")]
    public string FormaDePago {
      get { return formaDePago; }
      set { formaDePago = value; }
    }

    [XmlAttribute("condicionesDePago")]
    public string CondicionesDePago {
      get { return condicionesDePago; }
      set { condicionesDePago = value; }
    }

    [XmlAttribute("subTotal")]
    public decimal SubTotal {
      get { return subTotal; }
      set { subTotal = value; }
    }

    [XmlAttribute("descuento")]
    public decimal Descuento {
      get { return descuento; }
      set { descuento = value; }
    }

    [XmlAttribute("motivoDescuento")]
    public string MotivoDescuento {
      get { return motivoDescuento; }
      set { motivoDescuento = value; }
    }

    [XmlAttribute("total")]
    public decimal Total {
      get { return total; }
      set { total = value; }
    }

    [XmlAttribute("metodoDePago")]
    public string MetodoDePago {
      get { return metodoDePago; }
      set { metodoDePago = value; }
    }

    /// <summary>
    /// The property name differs from the attribute name: the XML attribute is NumCtaPago.
    /// </summary>
    [XmlAttribute("NumCtaPago")]
    public string NumeroCuentaPago { get; set; }

    private TipoDeComprobante tipoDeComprobante;
    [XmlAttribute("tipoDeComprobante")]
    public TipoDeComprobante TipoDeComprobante {
      get { return tipoDeComprobante; }
      set { tipoDeComprobante = value; }
    }

    /// <summary>
    /// Precondition: datos must be a StringReader or a StreamReader. Any other reader makes the
    /// cast throw before the try block, so that error reaches the caller instead of becoming false.
    /// The reader is read to its end and cannot be reused.
    /// </summary>
    protected static bool EsTipoComprobante(TextReader datos, Type tipo) {
      XmlSerializer ser = new XmlSerializer(tipo);
      if (datos.GetType() == typeof(StringReader)) {
        datos = (StringReader)datos;
      } else {
        datos = (StreamReader)datos;
      }
      try {
        // DOTNETCOMPATIBLE
        XmlDocument doc = new XmlDocument();
        // A null resolver stops the loader from fetching external DTDs or entities named in the
        // input.
        doc.XmlResolver = null;
        doc.LoadXml(datos.ReadToEnd());

        // If the root element has no version attribute, the value stays empty and the default
        // serializer is used.
        string versionResult = "";
        if (doc.DocumentElement != null && doc.DocumentElement.Attributes != null && doc.DocumentElement.Attributes["version"] != null) {
          versionResult = doc.DocumentElement.Attributes["version"].Value;
        }

        if (tipo == typeof(ComprobanteDotnetXML) && versionResult != null) {
          // For versions "2.0" and "3.0" the comprobante is remapped to the 3-1 namespace, so
          // such documents deserialize into ComprobanteDotnetXML; other versions use the type's
          // own mapping.
          if (versionResult == "2.0" || versionResult == "3.0") {
            ser = new XmlSerializer(typeof(ComprobanteDotnetXML), ComprobanteDotnetXML.SobrescriturasVersion31());
          }
        }

        // ReadToEnd has used up the original reader, so deserialization runs on a fresh reader
        // over the loaded document's XML.
        datos = new StringReader(doc.OuterXml);
        // ENDDOTNETCOMPATIBLE		
        ser.Deserialize(datos);
      } catch (Exception error) {
        // Malformed XML and a root or content that does not match the type both end here as false.
        return false;
      }
      return true;
    }
    protected static void ProbarXMLValido(TextReader datos, TextReader schema) {
      try {
        XmlReaderSettings settings = new XmlReaderSettings();
        settings.ValidationType = ValidationType.Schema;
        settings.DtdProcessing = DtdProcessing.Prohibit;
        settings.XmlResolver = null;
        settings.ValidationEventHandler += new ValidationEventHandler(settings_ValidationEventHandler);
        XmlReader sc = XmlReader.Create(schema);
        // A null target namespace makes the schema's own targetNamespace apply.
        settings.Schemas.Add(null, sc);
        XmlReader schemaR = XmlReader.Create(datos, settings);
        // Reading every node drives validation. Returning normally means the whole document
        // passed.
        while (schemaR.Read()) { }
      } catch (Exception ex) {
        throw ex;
      }
    }

    public virtual void ProbarXml() {
    }
    protected static void ProbarXMLValido(TextReader datos, List<TextReader> schemas) {

    }

    /// <summary>
    /// This turns each validation event into an exception, so validation stops at the first
    /// problem.
    /// </summary>
    static void settings_ValidationEventHandler(object sender, ValidationEventArgs e) {
      throw e.Exception;
    }


    static void validator_ValidationEventHandler(object sender, ValidationEventArgs e) {
      throw e.Exception;
    }
  }
}
