namespace CFD
{
    /// <summary>
    /// Status codes returned by the tax authority's stamping, cancellation and status services,
    /// kept as strings. Compare them with string equality. "001" depends on its leading zero, and
    /// "S" and the "N-" codes are not numeric, so converting to int would fail or merge codes.
    /// Asynchronous results are 001 and the 2xx cancellation and query codes. Synchronous stamping
    /// answers "S" on acceptance, and the 3xx and 4xx values are the rejections described in their
    /// summaries. The "N-" 5xx and 6xx codes come from the status response. These are const fields,
    /// so their values are copied into calling assemblies at compile time, and changing one needs
    /// those callers recompiled.
    /// </summary>
    public class CodigoEstatusCFDI
    {
        #region Código de estatus de envío asíncrono
        /// <summary>
        /// El CFDI fue recibido y está en proceso y pendiente.
        /// </summary>
        public const string EnvioPendiente = "001";
        /// <summary>
        /// UUID ha sido Cancelado previamente.
        /// </summary>
        public const string UUIDCancelado = "201";
        /// <summary>
        /// UUID ha sido Cancelado previamente al aceptar la Solicitud.
        /// </summary>
        public const string UUIDPreviamenteCancelado = "202";
        /// <summary>
        /// El UUID que se pretende cancelar no corresponde al RFC emisor.
        /// </summary>
        public const string UUIDNoCorrespondeEmisor = "203";
        /// <summary>
        /// El CFDI publicado se encuentra relacionado a otro UUID que evita su cancelación.
        /// </summary>
        public const string UUIDNoAplicableCancelacion = "204";
        /// <summary>
        /// UUID no existe (aplica para Consulta).
        /// </summary>
        public const string UUIDNoExiste = "205";

        #endregion Código de estatus de envío asíncrono

        #region Código de estatus de envío síncrono
        /// <summary>
        /// El CFDI fue recibido y está en proceso en caché para almacenamiento.
        /// </summary>
        public const string Aceptado = "S";
        /// <summary>
        /// El XML del CFDI no cumple con las reglas de validación del esquema XML del comprobante
        /// </summary>
        public const string XmlMalFormado = "301";
        /// <summary>
        /// Error en la composición del sello del CFDI recibido.
        /// </summary>
        public const string SelloMalFormado = "302";
        /// <summary>
        /// El elemento Emisor del CFDI no coincide con el RFC del emisor al que pertenece el CSD
        /// </summary>
        public const string SelloNoCorrespondeEmisor = "303";
        /// <summary>
        /// El certificado con el que está firmado el CFDI se encuentra Revocado
        /// </summary>
        public const string CertificadoRevocado = "304";
        /// <summary>
        /// La fecha de emisión del CFDI no está dentro de la vigencia del certificado.
        /// </summary>
        public const string FechaEmisionFueraVigenciaCertificado = "305";
        /// <summary>
        /// El campo noCertificado del CFDI no contiene un Certificado de Sello Digital autorizado.
        /// </summary>
        public const string NoCertificadoCSD = "306";
        /// <summary>
        /// Existe un timbre previo para el CFDI recibido, es decir que ya está publicado anteriormente.
        /// </summary>
        public const string ExisteTimbrePrevioCFDI = "307";
        /// <summary>
        /// El certificado con el que está firmado el CFDI no se emitió por el SAT, o fue revocado, o vencido
        /// </summary>
        public const string CertificadoNoEmitidoSAT = "308";
        /// <summary>
        /// La fecha y hora del CFDI se encuentra fuera del rango de los ultimos 5 días.
        /// </summary>
        public const string FechaHoraFueraRango = "401";
        /// <summary>
        /// RFC del Emisor no incluido en Lista de Contribuyentes Comprometidos.
        /// </summary>
        public const string RFCEmisorNoIncluidoListaContribuyentes = "402";
        /// <summary>
        /// La fecha de emisión del CFDI es anterior al 01-01-2011 y no está dentro de los comprobantes del Régimen de Tributación Simplificado.
        /// </summary>
        public const string FechaEmisionCFDIAnterior2011 = "403";
        #endregion

        #region Código de estatus respuesta
        /// <summary>
        /// No se encontró información de la firma digital especificada. Vuelva a consultar en 24 horas si la solicitud es correcta.
        /// </summary>
        public const string AutenticacionNoValida = "N-501";
        /// <summary>
        /// No se encontró información de ese comprobante
        /// </summary>
        public const string ComprobanteNoEncontradoRecepcion = "N-502";
        /// <summary>
        /// Los metadatos del comprobante no son válidos
        /// </summary>
        public const string MetadatosNoValidos = "N-503";
        /// <summary>
        /// La estructura del comprobante no es válida
        /// </summary>
        public const string EstructuraComprobanteNoValido = "N-504";
        /// <summary>
        /// Ocurren al calcular la expresión impresa al solicitar la consulta de estatus
        /// </summary>
        public const string ExpresionImpresaNoValida = "N-601";
        /// <summary>
        /// Alguno de los datos del request son inválidos o inconsistentes (“UUID”, “Emisor”, “Receptor”, y “Total” son requeridos).
        /// </summary>
        public const string ComprobanteNoEncontradoConsulta = "N-602";

        #endregion Código de estatus respuesta


        




    }
}
