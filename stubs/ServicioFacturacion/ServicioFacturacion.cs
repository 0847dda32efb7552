// Stand-in for the remote invoicing web service (the stamping service at the connector's
// "Servicio" address), which can't be had here. It listens with HttpListener on 127.0.0.1 at the
// port given on its command line, accepts only the user and password given there, the password in
// the form the connector stores and sends it (the lower-case hex MD5 of the one given here, as
// Configuracion.Guardar writes it with Crypt.MD5), and speaks the SOAP 1.1 of both of the connector's clients (document/literal wrapped in http://tempuri.org/,
// replies as a Respuesta data contract). It does the work on what it receives: it stamps a CFDI
// (XML 3.2 or 3.3, or a TXT invoice read and converted by 001_AdaptadorCFD) with a
// TimbreFiscalDigital and a new UUID, keeps what it stamped in memory, cancels, reports the
// status, and serves each invoice's PDF (a small page made from its data: a plain stand-in for the
// real renderer) and CBB image (a QR code of its verification data).
//
//   mono ServicioFacturacion.exe <puerto> <usuario> <contraseña>
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;
using AdaptadorCFD;
using QRCoder;

namespace ServicioFacturacion
{
    public static class Programa
    {
        public static int Main(string[] args)
        {
            if (args.Length != 3)
            {
                Console.Error.WriteLine("Uso: mono ServicioFacturacion.exe <puerto> <usuario> <contraseña>");
                return 2;
            }
            var servicio = new Servicio(int.Parse(args[0]), args[1], args[2]);
            servicio.Iniciar();
            Console.WriteLine("Servicio de facturación (stand-in) en " + servicio.Direccion);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }

    public class Servicio
    {
        private const string NS_CFDI = "http://www.sat.gob.mx/cfd/3";
        private const string NS_TFD = "http://www.sat.gob.mx/TimbreFiscalDigital";
        private const string NS_SOAP = "http://schemas.xmlsoap.org/soap/envelope/";
        private const string NO_CERTIFICADO_SAT = "00001000000000000001";
        private const decimal TOPE_CANCELACION_SIN_ACEPTACION = 5000m;

        // The elements of AddendaFE, in the order of its contract; the flags are booleans.
        private static readonly string[] CamposAddenda = {
            "adjunto", "asunto", "conceptoCreditoFiscal", "correosField", "crearCBBField", "crearPDFField", "enviarCorreoField",
            "enviarCorreoFieldSpecified", "etiquetaDePlantilla", "fechaDeVencimiento", "hashField", "huespedesCreditoFiscal", "idArchivo",
            "identificador", "importeCreditoFiscal", "informacionExtraField", "ish", "ivaExento", "mensaje", "noComprobanteField",
            "observacion1", "observacion2", "observacion3", "propinasHotel", "referencia", "tipoDeComprobanteField", "totalLetraHotel",
            "totalPagarHotel", "urlCBBField", "urlPDFField", "versionField" };
        private static readonly string[] Banderas = { "crearCBBField", "crearPDFField", "enviarCorreoField", "enviarCorreoFieldSpecified" };

        private class Timbrado
        {
            public string UUID, Version, Emisor, Receptor, Estado;
            public decimal Total;
        }

        private class Respuesta
        {
            public string Codigo, Mensaje, Modulo, Xml;
            public Dictionary<string, string> Addenda;
        }

        private readonly int _puerto;
        private readonly string _usuario;
        private readonly string _contrasenia;
        private readonly Dictionary<string, Timbrado> _timbrados = new Dictionary<string, Timbrado>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// A new 2048-bit key is made at each start and is tied to no certificate. So a SelloSAT
        /// signed here can't be checked against the certificate that NO_CERTIFICADO_SAT names, as a
        /// real stamp can. Stamps from one run also can't be checked with another run's key.
        /// </summary>
        private readonly RSACryptoServiceProvider _llaveSat = new RSACryptoServiceProvider(2048);
        private HttpListener _escucha;

        public string Direccion { get { return "http://127.0.0.1:" + _puerto + "/"; } }

        public Servicio(int puerto, string usuario, string contrasenia)
        {
            _puerto = puerto;
            _usuario = usuario;
            _contrasenia = new DorvaTec.Tools.Crypt().MD5(contrasenia);
        }

        public void Iniciar()
        {
            _escucha = new HttpListener();
            _escucha.Prefixes.Add(Direccion);
            _escucha.Start();
            HttpListener escucha = _escucha;
            new Thread(() =>
            {
                while (escucha.IsListening)
                {
                    HttpListenerContext contexto;
                    try { contexto = escucha.GetContext(); } catch (Exception) { return; }
                    ThreadPool.QueueUserWorkItem(_ => Atender(contexto));
                }
            }) { IsBackground = true }.Start();
        }

        public void Detener()
        {
            _escucha.Close();
        }

        private void Atender(HttpListenerContext contexto)
        {
            try
            {
                if (contexto.Request.HttpMethod == "GET")
                    Descargar(contexto);
                else
                    Contestar(contexto);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex);
                // Once the headers are sent, or the client has gone, only this request ends.
                try { contexto.Response.StatusCode = 500; } catch (InvalidOperationException) { }
            }
            try { contexto.Response.Close(); } catch (Exception ex) { Console.Error.WriteLine(ex.Message); }
        }

        // GET /pdf/<UUID> and /cbb/<UUID>.
        private void Descargar(HttpListenerContext contexto)
        {
            string[] partes = contexto.Request.Url.AbsolutePath.Trim('/').Split('/');
            Timbrado timbrado = partes.Length == 2 ? Buscar(partes[1]) : null;
            if (timbrado == null || (partes[0] != "pdf" && partes[0] != "cbb"))
            {
                contexto.Response.StatusCode = 404;
                return;
            }
            byte[] contenido = partes[0] == "pdf" ? Pdf(timbrado) : Cbb(timbrado);
            contexto.Response.ContentType = partes[0] == "pdf" ? "application/pdf" : "image/png";
            contexto.Response.ContentLength64 = contenido.Length;
            contexto.Response.OutputStream.Write(contenido, 0, contenido.Length);
        }

        private void Contestar(HttpListenerContext contexto)
        {
            var peticion = new XmlDocument { XmlResolver = null };
            using (var lector = new StreamReader(contexto.Request.InputStream, Encoding.UTF8))
                peticion.LoadXml(lector.ReadToEnd());
            XmlElement operacion = peticion.GetElementsByTagName("Body", NS_SOAP).OfType<XmlElement>().First().ChildNodes.OfType<XmlElement>().First();
            Func<string, string> argumento = nombre =>
            {
                XmlElement valor = operacion.ChildNodes.OfType<XmlElement>().FirstOrDefault(e => e.LocalName == nombre);
                return valor == null ? null : valor.InnerText;
            };
            var inicio = DateTime.Now;
            Respuesta respuesta;
            if (argumento("usuario") != _usuario || argumento("contrasenia") != _contrasenia)
                respuesta = new Respuesta { Codigo = "401", Modulo = "Autenticacion", Mensaje = "Usuario o contraseña incorrectos." };
            else
            {
                switch (operacion.LocalName)
                {
                    case "GenerarComprobante": respuesta = Generar(argumento("contenido")); break;
                    case "CancelarComprobante": respuesta = Cancelar(argumento("xml")); break;
                    case "ConsultarEstatus": respuesta = Consultar(argumento("xml")); break;
                    case "GenerarPDF": respuesta = GenerarPdf(argumento("xml")); break;
                    default: respuesta = new Respuesta { Codigo = "405", Modulo = operacion.LocalName, Mensaje = "Operación no disponible." }; break;
                }
            }
            byte[] sobre = Encoding.UTF8.GetBytes(Sobre(operacion.LocalName, respuesta, (DateTime.Now - inicio).TotalMilliseconds));
            contexto.Response.ContentType = "text/xml; charset=utf-8";
            contexto.Response.ContentLength64 = sobre.Length;
            contexto.Response.OutputStream.Write(sobre, 0, sobre.Length);
        }

        private string Sobre(string operacion, Respuesta respuesta, double milisegundos)
        {
            const string negocio = "http://schemas.datacontract.org/2004/07/FacturadorElectronicoNegocio";
            const string addendaNs = "http://schemas.datacontract.org/2004/07/";
            const string instancia = "http://www.w3.org/2001/XMLSchema-instance";
            var texto = new StringWriter();
            using (XmlWriter xml = XmlWriter.Create(texto, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                xml.WriteStartElement("s", "Envelope", NS_SOAP);
                xml.WriteStartElement("s", "Body", NS_SOAP);
                xml.WriteStartElement(operacion + "Response", "http://tempuri.org/");
                xml.WriteStartElement(operacion + "Result", "http://tempuri.org/");
                xml.WriteAttributeString("xmlns", "a", null, negocio);
                xml.WriteAttributeString("xmlns", "i", null, instancia);
                xml.WriteStartElement("addenda", negocio);
                xml.WriteAttributeString("xmlns", "b", null, addendaNs);
                if (respuesta.Addenda == null)
                    xml.WriteAttributeString("nil", instancia, "true");
                else
                {
                    foreach (string campo in CamposAddenda)
                    {
                        string valor;
                        respuesta.Addenda.TryGetValue(campo, out valor);
                        if (Banderas.Contains(campo))
                            valor = valor ?? "false";
                        Elemento(xml, campo, addendaNs, valor, instancia);
                    }
                }
                xml.WriteEndElement();
                Elemento(xml, "codigo", negocio, respuesta.Codigo, instancia);
                Elemento(xml, "fecha", negocio, DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"), instancia);
                Elemento(xml, "mensaje", negocio, respuesta.Mensaje, instancia);
                Elemento(xml, "modulo", negocio, respuesta.Modulo, instancia);
                Elemento(xml, "tiempo", negocio, milisegundos.ToString("0", CultureInfo.InvariantCulture), instancia);
                Elemento(xml, "xml", negocio, respuesta.Xml, instancia);
                xml.WriteEndDocument();
            }
            return texto.ToString();
        }

        private static void Elemento(XmlWriter xml, string nombre, string espacio, string valor, string instancia)
        {
            xml.WriteStartElement(nombre, espacio);
            if (valor == null)
                xml.WriteAttributeString("nil", instancia, "true");
            else
                xml.WriteString(valor);
            xml.WriteEndElement();
        }

        private Respuesta Generar(string contenido)
        {
            XmlDocument cfdi;
            string noComprobante = null, correos = null;
            try
            {
                if (string.IsNullOrWhiteSpace(contenido))
                    throw new ArgumentException("El contenido está vacío.");
                if (contenido.TrimStart().StartsWith("<"))
                {
                    cfdi = new XmlDocument { XmlResolver = null };
                    cfdi.LoadXml(contenido);
                }
                else
                {
                    IArchivo archivo = ArchivoFactory.ObtenerArchivo(contenido);
                    var txt = archivo as ArchivoTXT;
                    if (txt != null && archivo.Comprobante == null)
                        throw new ArgumentException(string.Join(Environment.NewLine, txt.Errores));
                    var dotnet = (ComprobanteDotnetXML)archivo.Comprobante;
                    noComprobante = dotnet.NoComprobante;
                    correos = dotnet.EnviarCorreo ? dotnet.CorreoReceptor : null;
                    cfdi = Serializar(archivo.ConvertirCFDI());
                }
            }
            catch (Exception ex)
            {
                return new Respuesta { Codigo = "301", Modulo = "Timbrado", Mensaje = "El comprobante no se pudo leer: " + ex.Message };
            }

            XmlElement raiz = cfdi.DocumentElement;
            string version = Atributo(raiz, "Version");
            // A real stamping service validates the issuer's seal and certificate before it
            // stamps. This stub checks only the root element and version, an existing stamp, the
            // emitter, the receiver and the total. A CFDI with no Sello is still stamped, with an
            // empty SelloCFD.
            if (raiz.LocalName != "Comprobante" || raiz.NamespaceURI != NS_CFDI || (version != "3.2" && version != "3.3"))
                return new Respuesta { Codigo = "302", Modulo = "Timbrado", Mensaje = "El documento no es un CFDI 3.2 o 3.3." };
            if (cfdi.GetElementsByTagName("TimbreFiscalDigital", NS_TFD).Count > 0)
                return new Respuesta { Codigo = "307", Modulo = "Timbrado", Mensaje = "El CFDI ya estaba timbrado." };
            XmlElement emisor = Hijo(raiz, "Emisor"), receptor = Hijo(raiz, "Receptor");
            decimal total;
            if (emisor == null || receptor == null || !decimal.TryParse(Atributo(raiz, "Total"), NumberStyles.Number, CultureInfo.InvariantCulture, out total))
                return new Respuesta { Codigo = "303", Modulo = "Timbrado", Mensaje = "Al CFDI le falta el emisor, el receptor o el total." };

            var timbrado = new Timbrado { UUID = Guid.NewGuid().ToString().ToUpperInvariant(), Version = version, Emisor = Atributo(emisor, "Rfc"), Receptor = Atributo(receptor, "Rfc"), Total = total, Estado = "E" };
            Timbrar(cfdi, timbrado);
            lock (_timbrados)
                _timbrados[timbrado.UUID] = timbrado;
            return new Respuesta
            {
                Codigo = "OK", Modulo = "Timbrado", Mensaje = "Comprobante timbrado: " + timbrado.UUID,
                Xml = Convert.ToBase64String(Encoding.UTF8.GetBytes(cfdi.OuterXml)),
                Addenda = Addenda(timbrado, noComprobante, correos)
            };
        }

        private Dictionary<string, string> Addenda(Timbrado timbrado, string noComprobante, string correos)
        {
            return new Dictionary<string, string>
            {
                { "versionField", timbrado.Version }, { "noComprobanteField", noComprobante }, { "correosField", correos },
                { "enviarCorreoField", correos == null ? "false" : "true" }, { "crearPDFField", "true" }, { "crearCBBField", "true" },
                { "urlPDFField", Direccion + "pdf/" + timbrado.UUID }, { "urlCBBField", Direccion + "cbb/" + timbrado.UUID }
            };
        }

        // A TXT invoice converted by 001 becomes a CFDI with the usual cfdi prefix.
        private static XmlDocument Serializar(ComprobanteCFDI comprobante)
        {
            var espacios = new XmlSerializerNamespaces();
            espacios.Add("cfdi", NS_CFDI);
            var texto = new StringWriter();
            new XmlSerializer(typeof(ComprobanteCFDI)).Serialize(texto, comprobante, espacios);
            var cfdi = new XmlDocument();
            cfdi.LoadXml(texto.ToString());
            // The text was written as UTF-16; it travels and is saved as UTF-8.
            ((XmlDeclaration)cfdi.FirstChild).Encoding = "utf-8";
            return cfdi;
        }

        /// <summary>
        /// Adds the TimbreFiscalDigital (1.1 for CFDI 3.3, 1.0 for 3.2) to the Complemento, sealed
        /// with this stand-in's own key over the stamp's original string.
        /// </summary>
        private void Timbrar(XmlDocument cfdi, Timbrado timbrado)
        {
            XmlElement raiz = cfdi.DocumentElement;
            bool v33 = timbrado.Version == "3.3";
            XmlElement complemento = Hijo(raiz, "Complemento");
            if (complemento == null)
                complemento = (XmlElement)raiz.InsertBefore(cfdi.CreateElement(raiz.Prefix, "Complemento", NS_CFDI), Hijo(raiz, "Addenda"));
            string fecha = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");
            string selloCfd = Atributo(raiz, "Sello") ?? string.Empty;
            var valores = v33
                ? new[] { "Version", "1.1", "UUID", timbrado.UUID, "FechaTimbrado", fecha, "RfcProvCertif", "PAC010101AA1", "SelloCFD", selloCfd, "NoCertificadoSAT", NO_CERTIFICADO_SAT }
                : new[] { "version", "1.0", "UUID", timbrado.UUID, "FechaTimbrado", fecha, "selloCFD", selloCfd, "noCertificadoSAT", NO_CERTIFICADO_SAT };
            XmlElement tfd = cfdi.CreateElement("tfd", "TimbreFiscalDigital", NS_TFD);
            var cadena = new StringBuilder("|");
            for (int i = 0; i < valores.Length; i += 2)
            {
                tfd.SetAttribute(valores[i], valores[i + 1]);
                cadena.Append("|").Append(valores[i + 1]);
            }
            cadena.Append("||");
            tfd.SetAttribute(v33 ? "SelloSAT" : "selloSAT", Convert.ToBase64String(_llaveSat.SignData(Encoding.UTF8.GetBytes(cadena.ToString()), "SHA256")));
            complemento.AppendChild(tfd);
        }

        private Respuesta Cancelar(string xml)
        {
            Timbrado timbrado = BuscarEn(xml);
            if (timbrado == null)
                return new Respuesta { Codigo = "404", Modulo = "Cancelacion", Mensaje = "El UUID no fue timbrado por este servicio." };
            lock (timbrado)
            {
                string codigo;
                if (timbrado.Estado == "C")
                    return new Respuesta { Codigo = "202", Modulo = "Cancelacion", Mensaje = "El comprobante ya había sido cancelado." };
                if (timbrado.Total <= TOPE_CANCELACION_SIN_ACEPTACION)
                {
                    timbrado.Estado = "C";
                    codigo = "OK";
                }
                else if (timbrado.Estado == "EC")
                    codigo = "CA09";
                else
                {
                    timbrado.Estado = "EC";
                    codigo = "CA08";
                }
                string acuse = string.Format(CultureInfo.InvariantCulture,
                    "<Acuse Fecha=\"{0:yyyy-MM-ddTHH:mm:ss}\" RfcEmisor=\"{1}\"><Folios><UUID>{2}</UUID><EstatusUUID>{3}</EstatusUUID></Folios></Acuse>",
                    DateTime.Now, timbrado.Emisor, timbrado.UUID, codigo == "OK" ? "201" : "202");
                return new Respuesta
                {
                    Codigo = codigo, Modulo = "Cancelacion",
                    Mensaje = codigo == "OK" ? "Comprobante cancelado." : codigo == "CA08" ? "La cancelación espera la aceptación del receptor." : "La solicitud de cancelación ya había sido enviada.",
                    Xml = Convert.ToBase64String(Encoding.UTF8.GetBytes(acuse)),
                    Addenda = codigo == "OK" ? new Dictionary<string, string> { { "versionField", timbrado.Version }, { "urlPDFField", Direccion + "pdf/" + timbrado.UUID } } : null
                };
            }
        }

        private Respuesta Consultar(string xml)
        {
            Timbrado timbrado = BuscarEn(xml);
            if (timbrado == null)
                return new Respuesta { Codigo = "404", Modulo = "Consulta", Mensaje = "El UUID no fue timbrado por este servicio." };
            string estado = timbrado.Estado == "C" ? "CD" : timbrado.Estado;
            return new Respuesta { Codigo = estado, Modulo = "Consulta", Mensaje = "Estatus del comprobante " + timbrado.UUID + ": " + estado };
        }

        private Respuesta GenerarPdf(string xml)
        {
            Timbrado timbrado = BuscarEn(xml);
            if (timbrado == null)
                return new Respuesta { Codigo = "404", Modulo = "PDF", Mensaje = "El comprobante no está timbrado por este servicio." };
            return new Respuesta { Codigo = "OK", Modulo = "PDF", Mensaje = "PDF disponible.", Addenda = Addenda(timbrado, null, null) };
        }

        // The stamp's UUID in a stamped CFDI, or null when the text holds none.
        private Timbrado BuscarEn(string xml)
        {
            try
            {
                var cfdi = new XmlDocument { XmlResolver = null };
                cfdi.LoadXml(xml);
                XmlElement tfd = cfdi.GetElementsByTagName("TimbreFiscalDigital", NS_TFD).OfType<XmlElement>().FirstOrDefault();
                return tfd == null ? null : Buscar(tfd.GetAttribute("UUID"));
            }
            catch (XmlException)
            {
                return null;
            }
        }

        private Timbrado Buscar(string uuid)
        {
            Timbrado timbrado;
            lock (_timbrados)
                return _timbrados.TryGetValue(uuid ?? string.Empty, out timbrado) ? timbrado : null;
        }

        // CFDI 3.3 capitalizes its attributes, 3.2 does not.
        private static string Atributo(XmlElement elemento, string nombre)
        {
            if (elemento.HasAttribute(nombre))
                return elemento.GetAttribute(nombre);
            string minuscula = char.ToLowerInvariant(nombre[0]) + nombre.Substring(1);
            return elemento.HasAttribute(minuscula) ? elemento.GetAttribute(minuscula) : null;
        }

        private static XmlElement Hijo(XmlElement elemento, string nombre)
        {
            return elemento.ChildNodes.OfType<XmlElement>().FirstOrDefault(e => e.LocalName == nombre && e.NamespaceURI == NS_CFDI);
        }

        // A one-page PDF with the invoice's data in Helvetica.
        private static byte[] Pdf(Timbrado timbrado)
        {
            var lineas = new[] {
                "Comprobante Fiscal Digital por Internet " + timbrado.Version, "UUID: " + timbrado.UUID,
                "Emisor: " + timbrado.Emisor, "Receptor: " + timbrado.Receptor,
                "Total: " + timbrado.Total.ToString("#,##0.00", CultureInfo.InvariantCulture),
                "Estado: " + (timbrado.Estado == "C" ? "CANCELADO" : timbrado.Estado == "EC" ? "EN PROCESO DE CANCELACION" : "VIGENTE") };
            var contenido = new StringBuilder("BT /F1 12 Tf 72 720 Td 16 TL");
            foreach (string linea in lineas)
                contenido.Append(" (").Append(linea.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)")).Append(") '");
            contenido.Append(" ET");
            var objetos = new[] {
                "<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                "<< /Length " + contenido.Length + " >>\nstream\n" + contenido + "\nendstream",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>" };
            var pdf = new StringBuilder("%PDF-1.4\n");
            var posiciones = new List<int>();
            for (int i = 0; i < objetos.Length; i++)
            {
                posiciones.Add(pdf.Length);
                pdf.Append(i + 1).Append(" 0 obj\n").Append(objetos[i]).Append("\nendobj\n");
            }
            int xref = pdf.Length;
            pdf.Append("xref\n0 ").Append(objetos.Length + 1).Append("\n0000000000 65535 f \n");
            foreach (int posicion in posiciones)
                pdf.Append(posicion.ToString("D10")).Append(" 00000 n \n");
            pdf.Append("trailer\n<< /Size ").Append(objetos.Length + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            return Encoding.ASCII.GetBytes(pdf.ToString());
        }

        // The QR code of the invoice's verification data, large enough for the connector, which
        // keeps only images of at least 10240 bytes.
        private static byte[] Cbb(Timbrado timbrado)
        {
            string datos = string.Format(CultureInfo.InvariantCulture, "?re={0}&rr={1}&tt={2:0000000000.000000}&id={3}", timbrado.Emisor, timbrado.Receptor, timbrado.Total, timbrado.UUID);
            using (var generador = new QRCodeGenerator())
            using (var codigo = new PngByteQRCode(generador.CreateQrCode(datos, QRCodeGenerator.ECCLevel.Q)))
                return codigo.GetGraphic(60);
        }
    }
}
