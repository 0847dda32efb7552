/*
 * Holds the connector's settings (work folders, service address and credentials, output switches,
 * timeouts and SMTP data) and moves them between this object, a key under HKEY_LOCAL_MACHINE and
 * an XML file. The parameterless constructor reads the key and creates it if it is missing. The
 * string constructor deserializes a file, and the two Guardar overloads write back to either
 * store; the registry overload validates first, so a failed check throws before any value is
 * written. The class also builds a processed-file name from a template of [@NAME] tokens joined by
 * optional one-character separators, filling the tokens from XML text, from a parsed comprobante
 * object, or from sample values for a preview. All three naming methods first call
 * VerificarSintaxisFormato, so the anchored template regex is known to match before its first
 * match is indexed.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Serialization;

using Microsoft.Win32;
using DorvaTec;
using System.Security.AccessControl;

namespace WinConnector.Core
{
    /// <summary>
    /// Clase para manejar las configuraciones del ERP
    /// </summary>
    public class Configuracion
    {
        #region CONSTANTES
        /// <summary>
        /// Path of the key under HKEY_LOCAL_MACHINE. Most REGISTRO_* constants below are value
        /// names inside it; each of those is read by the parameterless constructor and written by
        /// Guardar() under the same name.
        /// </summary>
        public const string CLAVE_REGISTRO = "Software\\CFDI 2.0";
        public const string REGISTRO_ARCHIVOS_PROCESADOS = "Procesados";
        public const string REGISTRO_ARCHIVOS_PARA_PROCESAR = "Para procesar";
        public const string REGISTRO_ARCHIVOS_PENDIENTES = "Pendientes";
        public const string REGISTRO_ARCHIVOS_ERRONEOS = "Erroneos";
        public const string REGISTRO_DIRECCION_SERVICIO = "Servicio";
        public const string REGISTRO_ARCHIVOS_CANCELAR = "Para Cancelar";
        public const string REGISTRO_ARCHIVOS_XML_PDF = "Para Generar PDF"; // Para Generar PDF
        public const string REGISTRO_ARCHIVOS_CONSULTAR = "Para Consultar";
        public const string REGISTRO_ARCHIVOS_XML = "XML";
        public const string REGISTRO_ARCHIVOS_PDF = "PDF";
        public const string REGISTRO_ARCHIVOS_CBB = "CBB";
        public const string REGISTRO_ARCHIVOS_CANCELADOS = "Cancelados";
        public const string REGISTRO_CREAR_PDF = "Crear PDF";
        public const string REGISTRO_CREAR_CBB = "Crear CBB";
        public const string REGISTRO_CREAR_PDF_CANCELADO = "PDF Cancelado";
        /// <summary>
        /// Stored as text. The constructor falls back to "3" when the value is missing, and
        /// VerificarConfiguracion rejects anything below 1.
        /// </summary>
        public const string REGISTRO_TIMEOUT_SERVICIO = "Timeout Respuesta";
        /// <summary>
        /// Stored as text. The constructor falls back to "60" when the value is missing, and
        /// VerificarConfiguracion rejects anything below 10.
        /// </summary>
        public const string REGISTRO_TIEMPO_DESCARGA = "Tiempo Descarga";
        public const string REGISTRO_ARCHIVO_ENTRADA = "Archivo Entrada";
        public const string REGISTRO_ARCHIVO_ENTRADA_TIPO = "Tipo Archivo Entrada";
        public const string REGISTRO_DE_SERIES = "Series";
        public const string REGISTRO_PROCESO_MULTIHILO = "Proceso Multihilo";
        public const string REGISTRO_USUARIO = "Usuario";
        /// <summary>
        /// After a save with CambiarContrasenia set, this value holds the MD5 text of the password
        /// rather than the password itself.
        /// </summary>
        public const string REGISTRO_CONTRASENIA = "Contraseña";
        public const string REGISTRO_FORMATO_NOMBRE_ARCHIVOS_PROCESADOS = "Formato Nombre Archivos Procesados";
        public const string REGISTRO_ARCHIVOS_BILLING = "Billings";
        public const string REGISTRO_SMTP_ENVIAR_EMAIL = "SMTP Enviar Email";
        public const string REGISTRO_SMTP_HOST = "SMTP Host";
        public const string REGISTRO_SMTP_PUERTO = "SMTP Puerto";
        public const string REGISTRO_SMTP_USUARIO = "SMTP Usuario";
        /// <summary>
        /// Holds the Base64 form of the password's UTF-8 bytes. The constructor decodes it, and
        /// Guardar() encodes it again.
        /// </summary>
        public const string REGISTRO_SMTP_CONTRASENIA = "SMTP Contrasenia";
        public const string REGISTRO_SMTP_NOMBRE_MOSTRAR = "SMTP Nombre Mostrar";
        public const string REGISTRO_SMTP_CUERPO_EMAIL = "SMTP Cuerpo Mensaje";
        public const string REGISTRO_SMTP_ASUNTO = "SMTP Asunto";
        public const string REGISTRO_SMTP_SSL = "SMTP SSL";
        public const string REGISTRO_RESPETAR_NOMBRE_ORIGEN = "Respetar Nombre Origen";
        /// <summary>
        /// With the preview's sample values this gives "AAAA010101AAA\AAAA010101AAA-A-1-" followed
        /// by the year, month, day, hour, minute and second without padding (month 3 gives "3").
        /// The issuer token may appear twice because the duplicate check does not cover it.
        /// </summary>
        public const string FORMATO_NOMBRE_ARCHIVOS_POR_DEFECTO = @"[@Emisor]\[@Emisor]-[@Serie]-[@Folio]-[@Año]-[@Mes]-[@Dia]-[@Hora]-[@Minuto]-[@Segundo]";

        public const string NOMBRE_VISOR_EVENTOS = "CFDI WinConector ERP";
        /// <summary>
        /// A backslash or slash separator makes a subfolder when the name is used as a path, as the
        /// default template does with the issuer first. The separator group captures before every
        /// variable but the first, empty when two variables touch, so captures line up.
        /// </summary>
        public const string EXPRESION_FORMATO = "^(?<variable>\\[\\@[A-Za-zÑñ]+\\])((?<separador>[-\\\\/_\\s]?)(?<variable>\\[\\@[A-Za-zÑñ]+\\]))*$";

        public const string EJEMPLO_SERIE = "A";
        public const string EJEMPLO_FOLIO = "1";
        public const string EJEMPLO_RFC_EMISOR = "AAAA010101AAA";
        public const string EJEMPLO_RFC_RECEPTOR = "AAA010102AA4";
        public const string EJEMPLO_TIPO = "FACTURA";
        public const string EJEMPLO_UUID = "DD99BE35-E9AE-47F7-A712-21CFF77D8531";
        public const string VARIABLE_RFC_EMISOR = "[@EMISOR]";
        public const string VARIABLE_RFC_RECEPTOR = "[@RECEPTOR]";
        public const string VARIABLE_SERIE = "[@SERIE]";
        public const string VARIABLE_FOLIO = "[@FOLIO]";
        public const string VARIABLE_TIPO = "[@TIPO]";
        public const string VARIABLE_UUID = "[@UUID]";
        public const string VARIABLE_ANIO = "[@AÑO]";
        public const string VARIABLE_MES = "[@MES]";
        public const string VARIABLE_DIA = "[@DIA]";
        public const string VARIABLE_HORA = "[@HORA]";
        public const string VARIABLE_MINUTO = "[@MINUTO]";
        public const string VARIABLE_SEGUNDO = "[@SEGUNDO]";
        public const string VARIABLE_NOCOMPROBANTE = "[@NOCOMPROBANTE]";

        /// <summary>
        /// Key passed to ObtenerValor to fetch the issue date. The value must be in sortable form
        /// so that ParseExact accepts it.
        /// </summary>
        public const string CAMPO_XML_FECHA = "FECHA";

        #endregion

        #region ATRIBUTOS
        /// <summary>
        /// Key shared by the parameterless constructor (opened read-only) and Guardar() (reopened
        /// writable). It stays null for an instance built from an XML file until Guardar() assigns
        /// it.
        /// </summary>
        RegistryKey _registro;
        #endregion

        #region PROPIEDADES
        public string CarpetaParaProcesar { get; set; }
        public string CarpetaPendientes { get; set; }
        public string CarpetaErroneos { get; set; }
        public string CarpetaXML { get; set; }
        public string CarpetaPDF { get; set; }
        public string CarpetaCBB { get; set; }

        public bool CrearPDF { get; set; }
        public bool CrearCBB { get; set; }

        public string CarpetaCancelados { get; set; }
        public string CarpetaParaCancelar { get; set; }
        public string CarpetaParaConsultar { get; set; }

        public bool CrearPDFCancelado { get; set; }

        public string CarpetaParaGenerarPDF { get; set; }

        /// <summary>
        /// Read from the registry as text through bool.Parse, so any value other than "True" or
        /// "False" (in any letter case) makes construction throw.
        /// </summary>
        public bool EsProcesoMultihilo { get; set; }

        /// <summary>
        /// Minutes, according to the validation message. It must be at least 1 to pass
        /// VerificarConfiguracion.
        /// </summary>
        public int TimeoutServicio { get; set; }
        /// <summary>
        /// Seconds, according to the validation message. It must be at least 10 to pass
        /// VerificarConfiguracion.
        /// </summary>
        public int TiempoDescarga { get; set; }

        /// <summary>
        /// Neither constructor assigns this, nor TipoArchivoEntrada or Series. ArchivoEntrada
        /// therefore stays false unless a caller sets it, and the 777 check cannot fire for a
        /// freshly loaded object.
        /// </summary>
        public bool ArchivoEntrada { get; set; }
        public string TipoArchivoEntrada { get; set; }
        public string Series { get; set; }

        public string CarpetaBillings { get; set; }

        public string DireccionServicio { get; set; }
        public string Usuario { get; set; }
        /// <summary>
        /// Holds whatever the source stores. After loading from the registry this is the MD5 text
        /// written by an earlier save, not the typed password.
        /// </summary>
        public string Contrasenia { get; set; }
        /// <summary>
        /// Guardar() hashes and writes the password only when this is true, so a hash loaded from
        /// the registry is not hashed a second time. Neither constructor sets it.
        /// </summary>
        public bool CambiarContrasenia { get; set; }

        public string FormatoNombreArchivosProcesados { get; set; }

        public bool SMTPEnviarEmail { get; set; }
        public string SMTPHost { get; set; }
        /// <summary>
        /// Kept as text. Validation only requires it to be non-empty when sending is enabled.
        /// </summary>
        public string SMTPPuerto { get; set; }
        public string SMTPUsuario { get; set; }
        public string SMTPContrasenia { get; set; }
        public string SMTPAsunto { get; set; }
        /// <summary>
        /// The registry constructor replaces each CRLF with "&lt;br&gt;". Guardar() writes the
        /// property back as held, so after a load-and-save cycle the stored text contains
        /// "&lt;br&gt;".
        /// </summary>
        public string SMTPCuerpoMensaje { get; set; }
        public bool SMTPSsl { get; set; }

        /// <summary>
        /// When true, VerificarConfiguracion skips the template check. The naming methods still
        /// validate the template on every call.
        /// </summary>
        public bool RespetarNombreOrigen { get; set; }
        #endregion

        #region CONSTRUCTORES
        /// <summary>
        /// Constructor por defecto, inicializa la clase con los valores existentes del registro de Windows para cada uno de los valores de los campos
        ///  </summary>
        public Configuracion()
        {
            // The key is opened for reading only, which needs no administrator rights; Guardar
            // opens it for writing.
            _registro = Registry.LocalMachine.OpenSubKey(CLAVE_REGISTRO);
            // The key is missing, for example on a first run. Creating it under HKEY_LOCAL_MACHINE
            // needs write access there, and afterwards every GetValue below returns its default.
            if (_registro == null)
            {
                _registro = Registry.LocalMachine.CreateSubKey(CLAVE_REGISTRO, RegistryKeyPermissionCheck.ReadWriteSubTree);
            }

            // The default string.Empty means a missing value becomes "" rather than null, which
            // the emptiness checks in VerificarConfiguracion then report.
            CarpetaParaProcesar = _registro.GetValue(REGISTRO_ARCHIVOS_PARA_PROCESAR, string.Empty).ToString();
            CarpetaErroneos = _registro.GetValue(REGISTRO_ARCHIVOS_ERRONEOS, string.Empty).ToString();
            CarpetaPendientes = _registro.GetValue(REGISTRO_ARCHIVOS_PENDIENTES, string.Empty).ToString();

            CarpetaParaCancelar = _registro.GetValue(REGISTRO_ARCHIVOS_CANCELAR, string.Empty).ToString();
            CarpetaParaGenerarPDF = _registro.GetValue(REGISTRO_ARCHIVOS_XML_PDF, string.Empty).ToString();
            CarpetaParaConsultar = _registro.GetValue(REGISTRO_ARCHIVOS_CONSULTAR, string.Empty).ToString();

            CarpetaXML = _registro.GetValue(REGISTRO_ARCHIVOS_XML, string.Empty).ToString();
            CarpetaPDF = _registro.GetValue(REGISTRO_ARCHIVOS_PDF, string.Empty).ToString();
            CarpetaCBB = _registro.GetValue(REGISTRO_ARCHIVOS_CBB, string.Empty).ToString();
            CarpetaCancelados = _registro.GetValue(REGISTRO_ARCHIVOS_CANCELADOS, string.Empty).ToString();

            // bool.Parse accepts "True" or "False" in any case; any other stored text throws
            // FormatException and fails construction.
            CrearPDF = bool.Parse(_registro.GetValue(REGISTRO_CREAR_PDF, bool.FalseString).ToString());
            CrearCBB = bool.Parse(_registro.GetValue(REGISTRO_CREAR_CBB, bool.FalseString).ToString());
            CrearPDFCancelado = bool.Parse(_registro.GetValue(REGISTRO_CREAR_PDF_CANCELADO, bool.FalseString).ToString());

            EsProcesoMultihilo = bool.Parse(_registro.GetValue(REGISTRO_PROCESO_MULTIHILO, bool.FalseString).ToString());

            // Convert.ToInt32 parses the stored text. A missing value gives 3 here and 60 on the
            // next line, and non-numeric text throws FormatException.
            TimeoutServicio = Convert.ToInt32(_registro.GetValue(REGISTRO_TIMEOUT_SERVICIO, "3"));
            TiempoDescarga = Convert.ToInt32(_registro.GetValue(REGISTRO_TIEMPO_DESCARGA, "60"));

            DireccionServicio = _registro.GetValue(REGISTRO_DIRECCION_SERVICIO, string.Empty).ToString();
            Usuario = _registro.GetValue(REGISTRO_USUARIO, string.Empty).ToString();
            Contrasenia = _registro.GetValue(REGISTRO_CONTRASENIA, string.Empty).ToString();

            // The default applies only when the value is absent. The check below also covers a
            // value that is present but empty.
            FormatoNombreArchivosProcesados = _registro.GetValue(REGISTRO_FORMATO_NOMBRE_ARCHIVOS_PROCESADOS, FORMATO_NOMBRE_ARCHIVOS_POR_DEFECTO).ToString();

            if (string.IsNullOrEmpty(FormatoNombreArchivosProcesados))
            {
                FormatoNombreArchivosProcesados = FORMATO_NOMBRE_ARCHIVOS_POR_DEFECTO;
            }

            SMTPEnviarEmail = bool.Parse(_registro.GetValue(REGISTRO_SMTP_ENVIAR_EMAIL, bool.FalseString).ToString());
            SMTPHost = _registro.GetValue(REGISTRO_SMTP_HOST, string.Empty).ToString();
            SMTPPuerto = _registro.GetValue(REGISTRO_SMTP_PUERTO, string.Empty).ToString();
            SMTPUsuario = _registro.GetValue(REGISTRO_SMTP_USUARIO, string.Empty).ToString();
            // Reverses Guardar()'s Base64 encoding. A missing value decodes "" to an empty
            // password, and text that is not Base64 throws FormatException.
            SMTPContrasenia = Encoding.UTF8.GetString(Convert.FromBase64String(_registro.GetValue(REGISTRO_SMTP_CONTRASENIA, string.Empty).ToString()));
            SMTPCuerpoMensaje = _registro.GetValue(REGISTRO_SMTP_CUERPO_EMAIL, string.Empty).ToString().Replace("\r\n", "<br>");
            SMTPAsunto = _registro.GetValue(REGISTRO_SMTP_ASUNTO, string.Empty).ToString();
            SMTPSsl = bool.Parse(_registro.GetValue(REGISTRO_SMTP_SSL, bool.FalseString).ToString());
            // For string input Convert.ToBoolean follows the same rules as bool.Parse, so the same
            // "True" or "False" text is required.
            RespetarNombreOrigen = Convert.ToBoolean(_registro.GetValue(REGISTRO_RESPETAR_NOMBRE_ORIGEN, bool.FalseString).ToString());
        }
        /// <summary>
        /// Constructor de la clase inicializando los datos a partir de un archivo XML
        /// </summary>
        /// <param name="xmlFile">Ruta completa del archivo XML</param>
        public Configuracion(string xmlFile)
        {
            // When the file does not exist nothing is assigned: strings stay null, flags false and
            // numbers 0, so VerificarConfiguracion would throw 702 first.
            if (File.Exists(xmlFile))
            {
                // Leer el archivo con la configuración y añadirla a la variable
                using (StreamReader sr = new StreamReader(xmlFile))
                using (XmlReader reader = XmlReader.Create(sr, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
                {
                    // XmlSerializer creates the object through the public parameterless
                    // constructor, so the registry key is read (or created) first and the file's
                    // elements then override it. Settings missing from the file keep their
                    // registry values.
                    XmlSerializer xmlSerializer = new XmlSerializer(typeof(Configuracion));

                    // Every setting that the registry holds is copied from the file.
                    Configuracion cfgsettings = (Configuracion)xmlSerializer.Deserialize(reader);
                    // ArchivoEntrada, TipoArchivoEntrada, Series and CambiarContrasenia are not
                    // among the copied properties, so on this instance they keep their defaults.
                    this.DireccionServicio = cfgsettings.DireccionServicio;
                    this.Usuario = cfgsettings.Usuario;
                    this.Contrasenia = cfgsettings.Contrasenia;
                    this.CarpetaBillings = cfgsettings.CarpetaBillings;
                    this.CarpetaParaProcesar = cfgsettings.CarpetaParaProcesar;
                    this.CarpetaPendientes = cfgsettings.CarpetaPendientes;
                    this.CarpetaErroneos = cfgsettings.CarpetaErroneos;
                    this.CarpetaParaCancelar = cfgsettings.CarpetaParaCancelar;
                    this.CarpetaParaGenerarPDF = cfgsettings.CarpetaParaGenerarPDF;
                    this.CarpetaParaConsultar = cfgsettings.CarpetaParaConsultar;
                    this.CarpetaXML = cfgsettings.CarpetaXML;
                    this.CarpetaPDF = cfgsettings.CarpetaPDF;
                    this.CarpetaCBB = cfgsettings.CarpetaCBB;
                    this.CarpetaCancelados = cfgsettings.CarpetaCancelados;
                    this.CrearPDF = cfgsettings.CrearPDF;
                    this.CrearCBB = cfgsettings.CrearCBB;
                    this.CrearPDFCancelado = cfgsettings.CrearPDFCancelado;
                    this.EsProcesoMultihilo = cfgsettings.EsProcesoMultihilo;
                    this.TimeoutServicio = cfgsettings.TimeoutServicio;
                    this.TiempoDescarga = cfgsettings.TiempoDescarga;
                    this.RespetarNombreOrigen = cfgsettings.RespetarNombreOrigen;
                    // Same fallback as the registry constructor: a missing or empty template
                    // becomes the default.
                    this.FormatoNombreArchivosProcesados = string.IsNullOrEmpty(cfgsettings.FormatoNombreArchivosProcesados) ? FORMATO_NOMBRE_ARCHIVOS_POR_DEFECTO : cfgsettings.FormatoNombreArchivosProcesados;

                    this.SMTPEnviarEmail = cfgsettings.SMTPEnviarEmail;
                    this.SMTPHost = cfgsettings.SMTPHost;
                    this.SMTPPuerto = cfgsettings.SMTPPuerto;
                    this.SMTPUsuario = cfgsettings.SMTPUsuario;
                    this.SMTPContrasenia = cfgsettings.SMTPContrasenia;
                    this.SMTPAsunto = cfgsettings.SMTPAsunto;
                    this.SMTPCuerpoMensaje = cfgsettings.SMTPCuerpoMensaje;
                    this.SMTPSsl = cfgsettings.SMTPSsl;
                }
            }
        }
        #endregion

        #region METODOS PUBLICOS

        /// <summary>
        /// Verifica que los datos de configuración sean correctos
        /// </summary>
        public void VerificarConfiguracion()
        {

            // Checks run in this order and the first failure throws with its code. With both
            // CarpetaParaProcesar and Usuario empty, only 702 is reported.
            if (string.IsNullOrEmpty(CarpetaParaProcesar))
                throw new ConectorException("Debe especificar una carpeta para los archivos para procesar.", "702");

            if (string.IsNullOrEmpty(CarpetaErroneos))
                throw new ConectorException("Debe especificar una carpeta para los archivos erróneos.", "703");

            if (string.IsNullOrEmpty(CarpetaPendientes))
                throw new ConectorException("Debe especificar una carpeta para los archivos pendientes.", "704");

            if (string.IsNullOrEmpty(CarpetaParaCancelar))
                throw new ConectorException("Debe especificar una carpeta para los archivos para cancelar.", "728");

            if (string.IsNullOrEmpty(CarpetaCancelados))
                throw new ConectorException("Debe especificar una carpeta para los archivos cancelados.", "729");

            // The XML folder is required, but the PDF, CBB and PDF-generation folders are not
            // checked, even when CrearPDF is true.
            if (string.IsNullOrEmpty(CarpetaXML))
                throw new ConectorException("Debe especificar una carpeta para los archivos XML.", "722");

            if (string.IsNullOrEmpty(DireccionServicio))
                throw new ConectorException("Debe especificar la dirección URL del servicio.", "705");
            else if (!Regex.IsMatch(DireccionServicio, @"^(ftp|http|https):\/\/(\w+:{0,1}\w*@)?(\S+)(:[0-9]+)?(\/|\/([\w#!:.?+=&%@!\-\/]))?$"))
                throw new ConectorException("El formato de la dirección URL del servicio es incorrecto.", "706");

            if (string.IsNullOrEmpty(Usuario))
                throw new ConectorException("Debe especificar el nombre de usuario.", "707");

            if (string.IsNullOrEmpty(Contrasenia))
                throw new ConectorException("Debe de especificar la contraseña del nombre de usuario.", "708");

            if (string.IsNullOrEmpty(FormatoNombreArchivosProcesados))
                throw new ConectorException("Debe de especificar el formato del nombre de archivos procesados.", "709");

            // This can fire only when a caller has set ArchivoEntrada, since neither constructor
            // does.
            if (ArchivoEntrada && string.IsNullOrEmpty(TipoArchivoEntrada))
                throw new ConectorException("Debe de especificar un tipo de archivo de Entrada.", "777");

            // The three SMTP checks apply only while sending is enabled. The port is only required
            // to be non-empty, not numeric.
            if (SMTPEnviarEmail && string.IsNullOrEmpty(SMTPHost))
                throw new ConectorException("Debe de especificar el nombre del host de su servidor SMTP.", "725");

            if (SMTPEnviarEmail && string.IsNullOrEmpty(SMTPPuerto))
                throw new ConectorException("Debe de especificar el número de puerto de conexión del servidor de correo electrónico.", "726");

            if (SMTPEnviarEmail && string.IsNullOrEmpty(SMTPUsuario))
                throw new ConectorException("Debe de especificar el nombre de usuario de conexión para el servidor de correo electrónico.", "727");

            // The template is checked only when original names are not kept. Its own failures use
            // codes 710, 711 and 712.
            if (!RespetarNombreOrigen)
                VerificarSintaxisFormato(this.FormatoNombreArchivosProcesados);

            // Both range checks share code 800. A timeout of 0 fails; a download wait of 9 fails
            // and 10 passes.
            if (TimeoutServicio < 1)
                throw new ConectorException("El valor de tiempo de respuesta del servicio no puede ser menor a 1 minuto.", "800");

            if (TiempoDescarga < 10)
                throw new ConectorException("El valor de tiempo de espera de descarga de documentos no puede ser menor a 10 segundos.", "800");
        }

        /// <summary>
        /// Obtiene el nombre asignado para un archivo procesado con los valores del xml
        /// </summary>
        /// <param name="xml"> Documento XML</param>
        /// <returns>Nombre del archivo procesado. Sin Extensión</returns>
        public string ObtenerNombreArchivoProcesado33(string xml, string noComprobante = null)
        {
            // The regex is anchored, so a valid template yields exactly one match. Without this
            // check an invalid template would give no match, and the [0] index below would throw
            // ArgumentOutOfRangeException.
            VerificarSintaxisFormato(this.FormatoNombreArchivosProcesados);

            List<string> elementos = new List<string>();
            // Builds an alternating list of variable, separator, variable. "[@Serie]-[@Folio]"
            // gives "[@Serie]", "-", "[@Folio]", and "[@Serie][@Folio]" gives "[@Serie]", "",
            // "[@Folio]".
            for (int i = 0; i < Regex.Matches(this.FormatoNombreArchivosProcesados, EXPRESION_FORMATO)[0].Groups["variable"].Captures.Count; i++)
            {
                if (i > 0)
                {
                    // Separator i-1 sits between variable i-1 and i; it is empty when the two
                    // variables touch.
                    elementos.Add(Regex.Matches(this.FormatoNombreArchivosProcesados, EXPRESION_FORMATO)[0].Groups["separador"].Captures[i - 1].Value);
                }
                elementos.Add(Regex.Matches(this.FormatoNombreArchivosProcesados, EXPRESION_FORMATO)[0].Groups["variable"].Captures[i].Value);
            }

            // The XML text is loaded once, and every token below reads its value through this
            // instance.
            IProcesadorXML procesadorXML = new ProcesadorXML();
            procesadorXML.AsignarXML(xml);

            StringBuilder nombreArchivo = new StringBuilder();
            string fecha = procesadorXML.ObtenerValor(CAMPO_XML_FECHA);
            // The current time is used when the document gives no date.
            DateTime fechaFactura = DateTime.Now;
            if (!string.IsNullOrEmpty(fecha))
            {
                CultureInfo culture = CultureInfo.InvariantCulture;
                // The sortable pattern is yyyy-MM-ddTHH:mm:ss, so a date with fractional seconds
                // or a time-zone offset throws FormatException here.
                fechaFactura = DateTime.ParseExact(fecha, culture.DateTimeFormat.SortableDateTimePattern, culture);
            }
            foreach (string elemento in elementos)
            {
                // Upper-casing lets mixed-case tokens match the constants. Separators match no
                // case and reach the default branch.
                switch (elemento.ToUpper())
                {
                    case VARIABLE_RFC_EMISOR:
                        nombreArchivo.Append(
                            procesadorXML.ObtenerValor(VARIABLE_RFC_EMISOR).ToUpper()
                        );
                        break;
                    case VARIABLE_RFC_RECEPTOR:
                        nombreArchivo.Append(
                            procesadorXML.ObtenerValor(VARIABLE_RFC_RECEPTOR).ToUpper()
                        );
                        break;
                    case VARIABLE_SERIE:
                        // "sin serie" is passed as the second argument for the series key.
                        nombreArchivo.Append(
                            procesadorXML.ObtenerValor(VARIABLE_SERIE, "sin serie").ToUpper()
                        );
                        break;
                    case VARIABLE_FOLIO:
                        nombreArchivo.Append(
                            procesadorXML.ObtenerValor(VARIABLE_FOLIO).ToUpper()
                        );
                        break;
                    case VARIABLE_TIPO:
                        nombreArchivo.Append(
                            procesadorXML.ObtenerValor(VARIABLE_TIPO).ToUpper()
                        );
                        break;
                    case VARIABLE_UUID:
                        nombreArchivo.Append(
                            procesadorXML.ObtenerValor(VARIABLE_UUID).ToUpper()
                        );
                        break;
                    // Date parts are written without padding, so month 3 gives "3" and minute 4
                    // gives "4".
                    case VARIABLE_ANIO:
                        nombreArchivo.Append(
                            fechaFactura.Year.ToString()
                        );
                        break;
                    case VARIABLE_MES:
                        nombreArchivo.Append(
                            fechaFactura.Month.ToString()
                        );
                        break;
                    case VARIABLE_DIA:
                        nombreArchivo.Append(
                            fechaFactura.Day.ToString()
                        );
                        break;
                    case VARIABLE_HORA:
                        nombreArchivo.Append(
                            fechaFactura.Hour.ToString()
                        );
                        break;
                    case VARIABLE_MINUTO:
                        nombreArchivo.Append(
                            fechaFactura.Minute.ToString()
                        );
                        break;
                    case VARIABLE_SEGUNDO:
                        nombreArchivo.Append(
                            fechaFactura.Second.ToString()
                        );
                        break;
                    case VARIABLE_NOCOMPROBANTE:
                        // An empty number adds nothing, but neighbouring separators are still
                        // appended. "[@Folio]-[@NoComprobante]" with folio 1 gives "1-".
                        if (string.IsNullOrEmpty(noComprobante))
                            break;

                        nombreArchivo.Append(
                            noComprobante
                        );
                        break;
                    default:
                        // Separators are appended as they are, so a backslash or slash becomes a
                        // subfolder when the name is used as a path.
                        nombreArchivo.Append(elemento);
                        break;
                }
            }

            // The name has no extension; the caller adds it.
            return nombreArchivo.ToString();
        }

        /// <summary>
        /// Obtiene el nombre asignado para un archivo procesado con los valores del cfdi
        /// </summary>
        /// <param name="cfdi">Documento CFDI</param>
        public string ObtenerNombreArchivoProcesado(CFD.Comprobante cfdi, string noComprobante = null)
        {
            // Follows the same steps as the XML-based overload, but values come from the object's
            // properties and there is no fallback to the current time.
            VerificarSintaxisFormato(this.FormatoNombreArchivosProcesados);

            List<string> elementos = new List<string>();
            for (int i = 0; i < Regex.Matches(this.FormatoNombreArchivosProcesados, EXPRESION_FORMATO)[0].Groups["variable"].Captures.Count; i++)
            {
                if (i > 0)
                {
                    elementos.Add(Regex.Matches(this.FormatoNombreArchivosProcesados, EXPRESION_FORMATO)[0].Groups["separador"].Captures[i - 1].Value);
                }
                elementos.Add(Regex.Matches(this.FormatoNombreArchivosProcesados, EXPRESION_FORMATO)[0].Groups["variable"].Captures[i].Value);
            }

            StringBuilder nombreArchivo = new StringBuilder();
            foreach (string elemento in elementos)
            {
                switch (elemento.ToUpper())
                {
                    case VARIABLE_RFC_EMISOR:
                        nombreArchivo.Append(
                            cfdi.DatosEmisor.RFC.ToUpper()
                        );
                        break;
                    case VARIABLE_RFC_RECEPTOR:
                        nombreArchivo.Append(
                            cfdi.DatosReceptor.RFC.ToUpper()
                        );
                        break;
                    case VARIABLE_SERIE:
                        // An empty series is replaced by "sin serie" on the caller's object
                        // itself, which keeps that value afterwards; the file name then shows "SIN
                        // SERIE".
                        cfdi.Serie = string.IsNullOrEmpty(cfdi.Serie) ? "sin serie" : cfdi.Serie;
                        nombreArchivo.Append(
                            cfdi.Serie.ToUpper()
                        );
                        break;
                    case VARIABLE_FOLIO:
                        nombreArchivo.Append(
                            cfdi.Folio.ToString().ToUpper()
                        );
                        break;
                    case VARIABLE_TIPO:
                        nombreArchivo.Append(
                            cfdi.TipoCFD.ToString().ToUpper()
                        );
                        break;
                    case VARIABLE_UUID:
                        nombreArchivo.Append(
                            cfdi.TimbreFiscal.UUID.ToString().ToUpper()
                        );
                        break;
                    case VARIABLE_ANIO:
                        // Fecha is converted again for each date token, and each token appends its
                        // part without padding.
                        nombreArchivo.Append(
                            Convert.ToDateTime(cfdi.Fecha).Year.ToString()
                        );
                        break;
                    case VARIABLE_MES:
                        nombreArchivo.Append(
                            Convert.ToDateTime(cfdi.Fecha).Month.ToString()
                        );
                        break;
                    case VARIABLE_DIA:
                        nombreArchivo.Append(
                            Convert.ToDateTime(cfdi.Fecha).Day.ToString()
                        );
                        break;
                    case VARIABLE_HORA:
                        nombreArchivo.Append(
                            Convert.ToDateTime(cfdi.Fecha).Hour.ToString()
                        );
                        break;
                    case VARIABLE_MINUTO:
                        nombreArchivo.Append(
                            Convert.ToDateTime(cfdi.Fecha).Minute.ToString()
                        );
                        break;
                    case VARIABLE_SEGUNDO:
                        nombreArchivo.Append(
                            Convert.ToDateTime(cfdi.Fecha).Second.ToString()
                        );
                        break;
                    // As in the XML-based overload, an empty number leaves only the surrounding
                    // separators.
                    case VARIABLE_NOCOMPROBANTE:
                        if (string.IsNullOrEmpty(noComprobante))
                            break;

                        nombreArchivo.Append(
                            noComprobante
                        );
                        break;
                    default:
                        nombreArchivo.Append(elemento);
                        break;
                }
            }

            return nombreArchivo.ToString();
        }

        /// <summary>
        /// Genera un ejemplo del nombre del archivo
        /// </summary>
        public string ObtenerNombreArchivoProcesado(string FormatoNombreArchivosProcesados)
        {
            // Validates the parameter, which shadows the property, so a template the user has not
            // saved yet can be previewed.
            VerificarSintaxisFormato(FormatoNombreArchivosProcesados);

            List<string> elementos = new List<string>();
            for (int i = 0; i < Regex.Matches(FormatoNombreArchivosProcesados, EXPRESION_FORMATO)[0].Groups["variable"].Captures.Count; i++)
            {
                if (i > 0)
                {
                    elementos.Add(Regex.Matches(FormatoNombreArchivosProcesados, EXPRESION_FORMATO)[0].Groups["separador"].Captures[i - 1].Value);
                }
                elementos.Add(Regex.Matches(FormatoNombreArchivosProcesados, EXPRESION_FORMATO)[0].Groups["variable"].Captures[i].Value);
            }

            StringBuilder nombreArchivo = new StringBuilder();
            foreach (string elemento in elementos)
            {
                switch (elemento.ToUpper())
                {
                    // Fixed sample values stand in for document data.
                    case VARIABLE_RFC_EMISOR:
                        nombreArchivo.Append(
                            EJEMPLO_RFC_EMISOR
                        );
                        break;
                    case VARIABLE_RFC_RECEPTOR:
                        nombreArchivo.Append(
                            EJEMPLO_RFC_RECEPTOR
                        );
                        break;
                    case VARIABLE_SERIE:
                        nombreArchivo.Append(
                            EJEMPLO_SERIE
                        );
                        break;
                    case VARIABLE_FOLIO:
                        nombreArchivo.Append(
                            EJEMPLO_FOLIO
                        );
                        break;
                    case VARIABLE_TIPO:
                        nombreArchivo.Append(
                            EJEMPLO_TIPO
                        );
                        break;
                    case VARIABLE_UUID:
                        nombreArchivo.Append(
                            EJEMPLO_UUID
                        );
                        break;
                    case VARIABLE_ANIO:
                        // Date parts come from the current clock, so two calls can differ.
                        nombreArchivo.Append(
                            DateTime.Now.Year.ToString()
                        );
                        break;
                    case VARIABLE_MES:
                        nombreArchivo.Append(
                            DateTime.Now.Month.ToString()
                        );
                        break;
                    case VARIABLE_DIA:
                        nombreArchivo.Append(
                            DateTime.Now.Day.ToString()
                        );
                        break;
                    case VARIABLE_HORA:
                        nombreArchivo.Append(
                            DateTime.Now.Hour.ToString()
                        );
                        break;
                    case VARIABLE_MINUTO:
                        nombreArchivo.Append(
                            DateTime.Now.Minute.ToString()
                        );
                        break;
                    case VARIABLE_SEGUNDO:
                        nombreArchivo.Append(
                            DateTime.Now.Second.ToString()
                        );
                        break;
                    case VARIABLE_NOCOMPROBANTE:
                        // Next(1000) gives a number from 0 to 999. Because the token may appear
                        // only once, each call draws at most one number.
                        Random rd = new Random();
                        nombreArchivo.Append(
                            rd.Next(1000).ToString()
                        );
                        break;
                    default:
                        nombreArchivo.Append(elemento);
                        break;
                }
            }

            return nombreArchivo.ToString();
        }

        /// <summary>
        /// Writes every setting to the registry key, opened here for writing, after the same
        /// validation, so invalid settings are never saved.
        /// </summary>
        public void Guardar()
        {
            // Validation runs before the key is opened for writing.
            this.VerificarConfiguracion();

            // This object is used only when the password is to be replaced.
            DorvaTec.Tools.Crypt utilerias = new DorvaTec.Tools.Crypt();
            // CreateSubKey opens the existing key writable, or creates it, replacing the read-only
            // handle the constructor stored.
            _registro = Registry.LocalMachine.CreateSubKey(CLAVE_REGISTRO, RegistryKeyPermissionCheck.ReadWriteSubTree);

            _registro.SetValue(REGISTRO_ARCHIVOS_PARA_PROCESAR, this.CarpetaParaProcesar);
            _registro.SetValue(REGISTRO_ARCHIVOS_ERRONEOS, this.CarpetaErroneos);
            _registro.SetValue(REGISTRO_ARCHIVOS_PENDIENTES, this.CarpetaPendientes);
            _registro.SetValue(REGISTRO_ARCHIVOS_CANCELAR, this.CarpetaParaCancelar);
            _registro.SetValue(REGISTRO_ARCHIVOS_XML_PDF, this.CarpetaParaGenerarPDF);
            _registro.SetValue(REGISTRO_ARCHIVOS_CONSULTAR, this.CarpetaParaConsultar);
            _registro.SetValue(REGISTRO_ARCHIVOS_XML, this.CarpetaXML);
            _registro.SetValue(REGISTRO_ARCHIVOS_PDF, this.CarpetaPDF);
            _registro.SetValue(REGISTRO_ARCHIVOS_CBB, this.CarpetaCBB);
            _registro.SetValue(REGISTRO_ARCHIVOS_CANCELADOS, this.CarpetaCancelados);
            // Flags and numbers are written as text so that the constructor's bool.Parse and
            // Convert.ToInt32 can read them back.
            _registro.SetValue(REGISTRO_CREAR_PDF, this.CrearPDF.ToString());
            _registro.SetValue(REGISTRO_CREAR_CBB, this.CrearCBB.ToString());
            _registro.SetValue(REGISTRO_CREAR_PDF_CANCELADO, this.CrearPDFCancelado.ToString());
            _registro.SetValue(REGISTRO_PROCESO_MULTIHILO, this.EsProcesoMultihilo.ToString());
            _registro.SetValue(REGISTRO_TIMEOUT_SERVICIO, this.TimeoutServicio.ToString());
            _registro.SetValue(REGISTRO_TIEMPO_DESCARGA, this.TiempoDescarga.ToString());
            _registro.SetValue(REGISTRO_DIRECCION_SERVICIO, this.DireccionServicio);
            _registro.SetValue(REGISTRO_USUARIO, this.Usuario);
            // When CambiarContrasenia is false, the stored password value is left untouched.
            if (this.CambiarContrasenia)
            {
                _registro.SetValue(REGISTRO_CONTRASENIA, utilerias.MD5(this.Contrasenia));
            }
            _registro.SetValue(REGISTRO_FORMATO_NOMBRE_ARCHIVOS_PROCESADOS, this.FormatoNombreArchivosProcesados);
            // A bool passed to SetValue is stored as its string form "True" or "False", which
            // bool.Parse accepts on the next load.
            _registro.SetValue(REGISTRO_SMTP_ENVIAR_EMAIL, this.SMTPEnviarEmail);
            _registro.SetValue(REGISTRO_SMTP_HOST, this.SMTPHost);
            _registro.SetValue(REGISTRO_SMTP_PUERTO, this.SMTPPuerto);
            _registro.SetValue(REGISTRO_SMTP_USUARIO, this.SMTPUsuario);
            // Encoded as Base64 of the UTF-8 bytes, which the constructor reverses.
            _registro.SetValue(REGISTRO_SMTP_CONTRASENIA, Convert.ToBase64String(Encoding.UTF8.GetBytes(this.SMTPContrasenia)));
            _registro.SetValue(REGISTRO_SMTP_ASUNTO, this.SMTPAsunto);
            // Written as held, so a body loaded from the registry is stored with "<br>" in place
            // of line breaks.
            _registro.SetValue(REGISTRO_SMTP_CUERPO_EMAIL, this.SMTPCuerpoMensaje);
            _registro.SetValue(REGISTRO_SMTP_SSL, this.SMTPSsl);
            _registro.SetValue(REGISTRO_RESPETAR_NOMBRE_ORIGEN, this.RespetarNombreOrigen);
        }

        /// <summary>
        /// Serializes all public read-write properties. The service password is written as Guardar
        /// keeps it in the registry: its MD5 once it has been changed. A failure is thrown.
        /// </summary>
        public void Guardar(string xmlFile)
        {
            // The false argument overwrites an existing file. Unlike Guardar(), this overload runs
            // no validation first.
            using (StreamWriter sw = new StreamWriter(xmlFile, false))
            {
                XmlSerializer xmlSerializer = new XmlSerializer(typeof(Configuracion));
                // A shallow copy is serialized so that replacing the password on it leaves this
                // instance's typed password unchanged.
                Configuracion copia = (Configuracion)this.MemberwiseClone();
                if (this.CambiarContrasenia)
                    copia.Contrasenia = new DorvaTec.Tools.Crypt().MD5(this.Contrasenia);

                // Every public read-write property is written, including CambiarContrasenia, which
                // the XML constructor does not copy back.
                xmlSerializer.Serialize(sw, copia);
            }
        }
        #endregion

        #region METODOS PRIVADOS
        private void VerificarSintaxisFormato(string formato)
        {
            // Three kinds of failure are possible. "[@Serie]--[@Folio]" fails here with 710
            // because a separator is at most one character. "[@Fecha]" fails below with 711, and a
            // repeated "[@Folio]" fails with 712.
            if (!Regex.IsMatch(formato, EXPRESION_FORMATO))
                throw new ConectorException("El formato del nombre de los archivos procesados es incorrecto.", "710");

            List<string> elementos = new List<string>();
            // Captures come in template order. Upper-casing makes the match case-insensitive, and
            // any unlisted token throws 711.
            foreach (Capture capture in Regex.Matches(formato, EXPRESION_FORMATO)[0].Groups["variable"].Captures)
            {
                switch (capture.Value.ToUpper())
                {
                    case VARIABLE_RFC_EMISOR:
                    case VARIABLE_RFC_RECEPTOR:
                    case VARIABLE_SERIE:
                    case VARIABLE_FOLIO:
                    case VARIABLE_TIPO:
                    case VARIABLE_UUID:
                    case VARIABLE_ANIO:
                    case VARIABLE_MES:
                    case VARIABLE_DIA:
                    case VARIABLE_HORA:
                    case VARIABLE_MINUTO:
                    case VARIABLE_SEGUNDO:
                    case VARIABLE_NOCOMPROBANTE:
                        elementos.Add(capture.Value);
                        break;
                    default:
                        throw new ConectorException("La variable " + capture.Value + " no es válida. Por favor especifique una variable como se describe en la tabla de variables del programa de configuración del ERP WinConector CFDI.", "711");
                }
            }

            // Only these nine tokens are limited to one use. The issuer, receiver, series and type
            // tokens may repeat, as the issuer does in the default template.
            if (elementos.Where(s => s.ToUpper() == VARIABLE_FOLIO).Count() > 1)
                throw new ConectorException("La variable [@FOLIO] ha sido especificada más de una vez en el formato del nombre del archivo.", "712");
            if (elementos.Where(s => s.ToUpper() == VARIABLE_UUID).Count() > 1)
                throw new ConectorException("La variable [@UUID] ha sido especificada más de una vez en el formato del nombre del archivo.", "712");
            if (elementos.Where(s => s.ToUpper() == VARIABLE_ANIO).Count() > 1)
                throw new ConectorException("La variable [@AÑO] ha sido especificada más de una vez en el formato del nombre del archivo.", "712");
            if (elementos.Where(s => s.ToUpper() == VARIABLE_MES).Count() > 1)
                throw new ConectorException("La variable [@MES] ha sido especificada más de una vez en el formato del nombre del archivo.", "712");
            if (elementos.Where(s => s.ToUpper() == VARIABLE_DIA).Count() > 1)
                throw new ConectorException("La variable [@DIA] ha sido especificada más de una vez en el formato del nombre del archivo.", "712");
            if (elementos.Where(s => s.ToUpper() == VARIABLE_HORA).Count() > 1)
                throw new ConectorException("La variable [@HORA] ha sido especificada más de una vez en el formato del nombre del archivo.", "712");
            if (elementos.Where(s => s.ToUpper() == VARIABLE_MINUTO).Count() > 1)
                throw new ConectorException("La variable [@MINUTO] ha sido especificada más de una vez en el formato del nombre del archivo.", "712");
            if (elementos.Where(s => s.ToUpper() == VARIABLE_SEGUNDO).Count() > 1)
                throw new ConectorException("La variable [@SEGUNDO] ha sido especificada más de una vez en el formato del nombre del archivo.", "712");
            if (elementos.Where(s => s.ToUpper() == VARIABLE_NOCOMPROBANTE).Count() > 1)
                throw new ConectorException("La variable [@NOCOMPROBANTE] ha sido especificada más de una vez en el formato del nombre del archivo.", "712");
        }
        #endregion
    }
}
