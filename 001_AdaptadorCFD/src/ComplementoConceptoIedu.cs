/*
 * A data holder for an XML element that carries six string attributes: version, student name,
 * curp, education level, autRVOE and rfcPago. Each public property reads and writes its own
 * private field with no checks, and XmlSerializer maps it to an attribute with the name given in
 * its XmlAttribute. A property left null is left out when the object is serialized.
 */
using System.Xml.Serialization;
namespace AdaptadorCFD {
    public class ComplementoConceptoIedu {


    string _version;

    [System.Xml.Serialization.XmlAttributeAttribute(AttributeName="version")]
    public string Version {
      get {
        return this._version;
      }
      set {
        this._version = value;
      }
    }
    string _nombreAlumno;

    [System.Xml.Serialization.XmlAttributeAttribute(AttributeName="nombreAlumno")]
    public string NombreAlumno {
      get {
        return this._nombreAlumno;
      }
      set {
        this._nombreAlumno = value;
      }
    }
    string _curp;

    [System.Xml.Serialization.XmlAttributeAttribute(AttributeName="curp")]
    public string Curp {
      get {
        return this._curp;
      }
      set {
        this._curp = value;
      }
    }
    string _nivelEducativo;

    [System.Xml.Serialization.XmlAttributeAttribute(AttributeName="nivelEducativo")]
    public string NivelEducativo {
      get {
        return this._nivelEducativo;
      }
      set {
        this._nivelEducativo = value;
      }
    }
    string _autRVOE;

    [System.Xml.Serialization.XmlAttributeAttribute(AttributeName="autRVOE")]
    public string AutRVOE {
      get {
        return this._autRVOE;
      }
      set {
        this._autRVOE = value;
      }
    }

    string _rfcPago;

    [System.Xml.Serialization.XmlAttributeAttribute(AttributeName="rfcPago")]
    public string RfcPago {
      get {
        return this._rfcPago;
      }
      set {
        this._rfcPago = value;
      }
    }
}
}
