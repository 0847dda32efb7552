/*
 * Enumerations with explicit numbers, so casts between these names and stored integer codes stay
 * stable.
 */
using CFD;
using System.Xml.Serialization;
using DorvaTec;

namespace CFD{
    /// <summary>
    /// Numbering starts at 1, so default(Estatus), which is 0, matches no member.
    /// </summary>
    public enum Estatus
    {
        PENDIENTE = 1,
        EMITIDO = 2,
        CANCELADO = 3,
    }

    public enum MetodoPago
    {
        EFECTIVO = 1, 
        TARJETA_DE_CREDITO = 2, 
        TARJETA_DE_DEBITO = 3, 
        TRANSFERENCIA= 4, 
        CHEQUE = 5, 
        MONEDERO_ELECTRONICO = 6, 
        PAYPAL = 7,
        NO_IDENTIFICADO = 8,
    }

    /// <summary>
    /// No members exist for 5 to 7; casting those numbers gives an unnamed value.
    /// </summary>
    public enum TipoComprobante
    {
        FACTURA = 1, 
        HONORARIOS = 2, 
        CREDITO = 3, 
        COMPLEMENTO= 4,   
        RECIBO_DE_ARRENDAMIENTO = 8,
        CARTA_PORTE = 9,
        NOTA_DE_CARGO = 10,
        DONATIVO = 11,
        RECIBO_OFICIAL = 12
    }

    public enum TipoCFD
    {
        INGRESO = 1,
        EGRESO = 2,
        TRASLADO = 3,
    }

    public enum TipoImpuesto
    {
        /// <summary>
        /// No values are given, so R is 0 and T is 1.
        /// </summary>
        R, T
    }

    public enum FormaPago
    {
        PAGO_EN_UNA_SOLA_EXHIBICION = 1,
        PAGO_EN_PARCIALIDADES = 2,
        PARCIALIDAD = 3,
    }
}
