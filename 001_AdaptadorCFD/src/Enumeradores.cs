/*
 * Declares the enumerations and the file-handling contract used by the receipt adapter. Public
 * enums name receipt and tax kinds. Internal enums give named issuer, receiver, issuing-location,
 * line-item and receipt fields consecutive integer positions. IArchivo declares loading a receipt
 * from text or streams, writing it out, detecting a format and converting between three receipt
 * types.
 */
using System;
using System.Xml.Serialization;

namespace AdaptadorCFD
{
    /// <summary>
    /// Tipos de comprobantes fiscales del contribuyente.
    /// </summary>
    [Serializable()]
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/2")]
    public enum ComprobanteTipoCFD
    {
        /// <remarks/>
        factura,

        /// <remarks/>
        honorarios,

        /// <remarks/>
        credito,

        /// <remarks/>
        donativo
    }

    /// <summary>
    /// Numbering starts at 1 and rises by one per member, so FechaAutorizacion ends at 23;
    /// inserting or reordering a member shifts every later value.
    /// </summary>
    internal enum EnumComprobanteTXT
    {
        Version = 1,
        Serie,
        Fecha,
        FormaDePago,
        Subtotal,
        Total,
        MetodoDePago,
        TipoDeComprobante,
        Moneda,
        TipoDeCambio,
        Observaciones,
        PorcentajeIVA,
        CondicionesPago,
        NoComprobante,
        InformacionExtra,
        EnviarCorreo,
        CorreoReceptor,
        TotalImpuestosRetenidos,
        TotalImpuestosTrasladados,
        TipoCFD,
        NumeroCuentaPago,
        NoAutorizacion,
        FechaAutorizacion
    }

    /// <summary>
    /// Starts at 2, giving RFC 2 and RegimenFiscal 3; the receiver, location and line-item enums
    /// also start at 2.
    /// </summary>
    internal enum EnumEmisor
    {
        RFC = 2,
        RegimenFiscal,
    }

    internal enum EnumReceptor
    {
        RFCReceptor = 2,
        NombreReceptor,
        Calle,
        NoExterior,
        NoInterior,
        Colonia,
        Localidad,
        Referencia,
        Municipio,
        Estado,
        Pais,
        CodigoPostal,
    }

    /// <summary>
    /// Same street fields in the same order as the receiver enum, with store number and name in
    /// place of tax id and name, so both run from 2 to 13.
    /// </summary>
    internal enum EnumExpedidoEn
    {
        NoTienda = 2,
        NombreTienda,
        Calle,
        NoExterior,
        NoInterior,
        Colonia,
        Localidad,
        Referencia,
        Municipio,
        Estado,
        Pais,
        CodigoPostal,
    }

    /// <summary>
    /// Runs from 2 for cantidad to 21 for rfcPago; adding a member anywhere earlier moves every
    /// later value.
    /// </summary>
    internal enum EnumConcepto
    {
        cantidad = 2,
        unidad,
        noIdentificacion,
        descripcion,
        valorUnitario,
        importe,
        impuestoTrasladadoConcepto,
        tasaImpuestoTrasladadoConcepto,
        importeImpuestoTrasladadoConcepto,
        impuestoRetenidoConcepto,
        importeImpuestoRetenidoConcepto,
        ImpuestoLocalTipo,
        ImpuestoLocalNombre,
        ImpuestoLocalTasa,
        ImpuestoLocalImporte,
        nombreAlumno,
        curp,
        nivelEducativo,
        autRVOE,
        rfcPago
    }

    /// <summary>
    /// Explicit values keep IVA at 0 and IEPS at 1 even if the members are reordered.
    /// </summary>
    [Serializable()]
    public enum TrasladoTipoImpuesto
    {
        IVA = 0,
        IEPS = 1,
    }

    /// <remarks/>
    [Serializable()]
    public enum RetencionTipoImpuesto
    {
        /// <remarks/>
        ISR,

        /// <remarks/>
        IVA,
    }

    [Serializable()]
    public enum TipoDeComprobante
    {
        ingreso = 0,
        egreso = 1,
        traslado = 2
    }

    public interface IArchivo
    {
        #region Propiedades
        ComprobanteBase Comprobante { get; set; }
        #endregion

        #region Metodos
        void DeserializarComprobante(String datos);
        ComprobanteBase ConvertirTipo(Type tipo);
        /// <summary>
        /// Takes the argument by reference, so an implementation may replace the caller's variable
        /// with a different instance.
        /// </summary>
        void ConvertirTipo(ref IArchivo archivo);
        void DeserializarComprobante(System.IO.Stream datos);
        void DeserializarComprobante(System.IO.TextReader datos);
        void DeserializarComprobante(System.IO.TextReader datos, Boolean validar);
        void SerializarComprobante(System.IO.TextWriter escritor);
        Boolean EsTipoArchivo(string datos);
        Boolean EsTipoArchivo(System.IO.Stream datos);
        Boolean EsTipoArchivo(System.IO.TextReader datos);
        ComprobanteDotnetXML ConvertirDotnetXML();
        ComprobanteCFD ConvertirCFD();
        ComprobanteCFDI ConvertirCFDI();
        #endregion
    }
}
