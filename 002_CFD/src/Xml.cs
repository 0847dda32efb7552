/*
 * Builds CFDI invoice XML from a Comprobante loaded by id and writes it to a string or a file.
 * GenerarXmlTimbrado first looks for stamped XML stored in the timbre table and falls back to
 * GenerarXml only when none is found, so a stored stamped document takes precedence over
 * regenerating it. GenerarXml(Comprobante, bool, bool) assembles the whole tree with XmlDocument:
 * root attributes, then Emisor, Receptor, Conceptos, Impuestos, Complemento and an optional
 * addenda. Every optional attribute goes through validarValorAtributoXML, which drops empty
 * values, and every amount goes through FormatoMonedaXML, which fixes the decimal point and four
 * decimals.
 */
using System;
using System.Data;
using System.Text;
using System.Xml;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using DorvaTec;
using System.Linq;

namespace CFD
{
	public class Xml
	{
        /// <summary>
        /// Namespace URIs used to create elements; each is paired with the prefix constant of the
        /// same suffix below, and every element is created with a matching prefix and namespace
        /// pair.
        /// </summary>
        public const string NAMESPACE_CFDI = "http://www.sat.gob.mx/cfd/3";
        public const string NAMESPACE_IMPUESTOS_LOCALES = "http://www.sat.gob.mx/implocal";
        public const string NAMESPACE_DONATARIAS = "http://www.sat.gob.mx/donat";
        public const string NAMESPACE_IEDU = "http://www.sat.gob.mx/iedu";
        public const string NAMESPACE_TIMBRADO_FISCAL_DIGITAL = "http://www.sat.gob.mx/TimbreFiscalDigital";
        public const string NAMESPACE_ADDENDA_FACTURADOR_ELECTRONICO = "http://www.proveedor-addendas.example/Addendas/FE";

        public const string PREFIJO_ADDENDA_FACTURADOR_ELECTRONICO = "fe";
        public const string PREFIJO_CFDI = "cfdi";
        public const string PREFIJO_IMPUESTOS_LOCALES = "implocal";
        public const string PREFIJO_DONATARIAS = "donat";
        public const string PREFIJO_IEDU = "iedu";
        public const string PREFIJO_TIMBRADO_FISCAL_DIGITAL = "tfd";
        /// <summary>
        /// Returns the stored CFDI text for the comprobante if it already carries a stamp,
        /// otherwise a freshly generated document, optionally with the addenda merged in by
        /// Comprobante.AgregarNodoAddenda.
        /// </summary>
        public string GenerarXmlTimbrado(string ComprobanteId, bool incluirAddenda)
        {
            DorvaTec.Tools.Database BD = new DorvaTec.Tools.Database();
            CFD.Comprobante Factura = new CFD.Comprobante();
            // Convert.ToInt32 throws on a non-numeric id, so only an integer is ever concatenated
            // into the query text.
            Factura.xmlCFDI = BD.GetOne("select top 1 CFDI from timbre where fkcomprobanteid = " + Convert.ToInt32(ComprobanteId));


            // A plain substring test on the stored text; an empty result or text without the
            // tfd-prefixed stamp element causes the document to be rebuilt from the database data
            // by GenerarXml.
            if (string.IsNullOrEmpty(Factura.xmlCFDI) || !Factura.xmlCFDI.Contains("tfd:TimbreFiscalDigital"))
            {
                Factura.xmlCFDI = this.GenerarXml(Convert.ToInt32(ComprobanteId));
            }
            // The result is whatever Factura.xmlCFDI holds after AgregarNodoAddenda runs; when
            // nodoAddenda is null the XML is returned unchanged.
            if (incluirAddenda)
            {
                Factura.Addenda = new CFD.Addenda(Convert.ToInt32(ComprobanteId));
                if (Factura.Addenda.nodoAddenda != null)
                {
                    Factura.AgregarNodoAddenda();
                }
            }

            return Factura.xmlCFDI;

        }
        /// <summary>
        /// Writes the stamped XML string to a file in UTF-8.
        /// </summary>
        public void GenerarArchivoXmlTimbrado(String ComprobanteId, String strNombreArchivo, bool incluirAddenda)
        {

            string strCFDI = GenerarXmlTimbrado(ComprobanteId, incluirAddenda);
            

            var writer = new System.Xml.XmlTextWriter(strNombreArchivo, Encoding.UTF8);
            writer.Formatting = System.Xml.Formatting.Indented;
            // WriteRaw copies the string as is, without escaping, so the Indented setting does not
            // reformat it and the file keeps the string's own layout and declaration.
            writer.WriteRaw(strCFDI);
            writer.Close();

        }

		/// <summary>
		/// Generates the XML from the database id and writes it raw to the file; the using block
		/// disposes the writer even if generation throws.
		/// </summary>
		public void GenerarArchivoXml(int intCFDId, String strNombreArchivo, String strAddenda)
		{
            using (var writer = new System.Xml.XmlTextWriter(strNombreArchivo, Encoding.UTF8))
            {
			    writer.Formatting = System.Xml.Formatting.Indented;
                writer.WriteRaw(GenerarXml(intCFDId));
            }
		}

        /// <summary>
        /// Writes an already built XML string to a file exactly as given.
        /// </summary>
        public void GenerarArchivoXml(string ContenidoXML, String strNombreArchivo, String strAddenda)
        {
            var writer = new System.Xml.XmlTextWriter(strNombreArchivo, Encoding.UTF8);
            writer.Formatting = System.Xml.Formatting.Indented;
            writer.WriteRaw(ContenidoXML);
            writer.Close();
        }

		/// <summary>
		/// Loads the comprobante by id and builds it with an XML declaration and no addenda.
		/// </summary>
		public string GenerarXml(int idCFDI)
		{
			Comprobante cfdi = new Comprobante(idCFDI);
			return GenerarXml(cfdi);
			
		}

		public string GenerarXml(Comprobante cfdi)
		{
			return GenerarXml(cfdi, false, false);
		}

        /// <summary>
        /// Builds the complete CFDI tree. Elements are appended to the root in a fixed order,
        /// Emisor, Receptor, Conceptos, Impuestos, Complemento, Addenda, so moving a block changes
        /// the element order in the output, which the referenced schema validates.
        /// </summary>
        public string GenerarXml(Comprobante cfdi, bool excluirDeclaracionXml, bool incluirAddendaFE)
		{
            XmlDocument xmlDocumento = new XmlDocument();


			// Skipping the declaration lets the returned string be embedded inside another
			// document.
			if (!excluirDeclaracionXml)
			{
				XmlDeclaration xmldecl;
				xmldecl = xmlDocumento.CreateXmlDeclaration("1.0", "utf-8", string.Empty);
				xmlDocumento.AppendChild(xmldecl);
			}


			// Version 3.2 keeps this location; any other version has the file name replaced, so
			// "3.0" points at cfdv3.xsd.
			string locationV3 = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv32.xsd";
            XmlElement nodoComprobanteCFDI = xmlDocumento.CreateElement(PREFIJO_CFDI, "Comprobante", NAMESPACE_CFDI);
            // The prefixes are declared on the root so child elements created in the same
            // namespaces do not redeclare them.
            nodoComprobanteCFDI.SetAttribute("xmlns:cfdi", NAMESPACE_CFDI);
            nodoComprobanteCFDI.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance");
            // This overload places schemaLocation in the XML Schema instance namespace declared
            // just above.
            nodoComprobanteCFDI.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", cfdi.Version == "3.2" ? locationV3 : locationV3.Replace("cfdv32.xsd", "cfdv3.xsd"));
            nodoComprobanteCFDI.SetAttribute("version", cfdi.Version);
            nodoComprobanteCFDI.SetAttribute("serie", cfdi.Serie);
            nodoComprobanteCFDI.SetAttribute("folio", cfdi.Folio.ToString());
            // Fecha.Value is read directly, and the format writes date and time with a literal T
            // and no time zone offset.
            nodoComprobanteCFDI.SetAttribute("fecha", cfdi.Fecha.Value.ToString("yyyy-MM-ddTHH:mm:ss"));
            // sello, noCertificado and certificado are set directly, so they skip the trimming and
            // empty-value omission that validarValorAtributoXML applies.
            nodoComprobanteCFDI.SetAttribute("sello", cfdi.SelloDigital);
            validarValorAtributoXML(ref nodoComprobanteCFDI, "formaDePago", cfdi.FormaDePago);
            nodoComprobanteCFDI.SetAttribute("noCertificado", cfdi.NoCertificado);
            nodoComprobanteCFDI.SetAttribute("certificado", cfdi.Certificado);
            validarValorAtributoXML(ref nodoComprobanteCFDI, "condicionesDePago", cfdi.CondicionesPago);
            // Amounts pass through FormatoMonedaXML; for example, a subtotal stored as "1500.5" is
            // written as "1500.5000".
            validarValorAtributoXML(ref nodoComprobanteCFDI, "subTotal", FormatoMonedaXML(cfdi.Subtotal));
            // An empty discount is turned into null before formatting, because FormatoMonedaXML
            // would throw on an empty string, while null makes it return "" and the attribute is
            // omitted.
            validarValorAtributoXML(ref nodoComprobanteCFDI, "descuento", string.IsNullOrEmpty(cfdi.Descuento) ? null : FormatoMonedaXML(cfdi.Descuento));
            validarValorAtributoXML(ref nodoComprobanteCFDI, "motivoDescuento", cfdi.MotivoDescuento);
            validarValorAtributoXML(ref nodoComprobanteCFDI, "TipoCambio", cfdi.TipoDeCambio);
            validarValorAtributoXML(ref nodoComprobanteCFDI, "Moneda", cfdi.Moneda);
            validarValorAtributoXML(ref nodoComprobanteCFDI, "total", FormatoMonedaXML(cfdi.Total));
            validarValorAtributoXML(ref nodoComprobanteCFDI, "metodoDePago", cfdi.MetodoDePago);


			// These payment and original-folio attributes are written only for version 3.2.
			if (cfdi.Version == "3.2")
			{
                validarValorAtributoXML(ref nodoComprobanteCFDI, "NumCtaPago", cfdi.NumeroCuentaPago);
				// The four original-folio attributes are written together, and only when the
				// original series text is non-empty.
				if (!String.IsNullOrEmpty(cfdi.SerieFolioFiscalOrig.ToString()))
				{
                    nodoComprobanteCFDI.SetAttribute("SerieFolioFiscalOrig", cfdi.SerieFolioFiscalOrig.ToString());
                    nodoComprobanteCFDI.SetAttribute("FolioFiscalOrig", cfdi.FolioFiscalOrig.ToString());
                    // The stored date is parsed with Convert.ToDateTime under the current culture,
                    // so it must be in a form that culture accepts.
                    nodoComprobanteCFDI.SetAttribute("FechaFolioFiscalOrig", Convert.ToDateTime(cfdi.FechaFolioFiscalOrig.ToString()).ToString("yyyy-MM-ddTHH:mm:ss"));
                    nodoComprobanteCFDI.SetAttribute("MontoFolioFiscalOrig", cfdi.MontoFolioFiscalOrig.ToString());
				}
			}

            // The value's text is lowercased, so "INGRESO" becomes "ingreso".
            validarValorAtributoXML(ref nodoComprobanteCFDI, "tipoDeComprobante", cfdi.TipoDeComprobante.ToString().ToLower());

			// LugarExpedicion exists only in version 3.2.
			if (cfdi.Version == "3.2")
			{
				string generarLugarExpedicion = "";
				// The issuing branch address is used only when it has a country; otherwise the
				// issuer's fiscal address is used.
				if (cfdi.DatosExpedidoEn != null && !string.IsNullOrEmpty(cfdi.DatosExpedidoEn.Pais))
				{
					// Parts are joined with commas and empty parts are skipped, so "Monterrey",
					// "Nuevo León", "México" gives "Monterrey,Nuevo León,México", while a missing
					// municipality gives ",Nuevo León,México".
					generarLugarExpedicion = (String.IsNullOrEmpty(cfdi.DatosExpedidoEn.Municipio) ? "" : cfdi.DatosExpedidoEn.Municipio) + (String.IsNullOrEmpty(cfdi.DatosExpedidoEn.Estado) ? "" : "," + cfdi.DatosExpedidoEn.Estado) + (String.IsNullOrEmpty(cfdi.DatosExpedidoEn.Pais) ? "" : "," + cfdi.DatosExpedidoEn.Pais);
				}
				else
				{
					generarLugarExpedicion = (String.IsNullOrEmpty(cfdi.DatosEmisor.Municipio) ? "" : cfdi.DatosEmisor.Municipio) + (String.IsNullOrEmpty(cfdi.DatosEmisor.Estado) ? "" : "," + cfdi.DatosEmisor.Estado) + (String.IsNullOrEmpty(cfdi.DatosEmisor.Pais) ? "" : "," + cfdi.DatosEmisor.Pais);
				}
                validarValorAtributoXML(ref nodoComprobanteCFDI, "LugarExpedicion", generarLugarExpedicion);
			}



            // Nodo Emisor
            XmlElement nodoEmisor = xmlDocumento.CreateElement(PREFIJO_CFDI, "Emisor", NAMESPACE_CFDI);
            // The issuer element is appended even when it ends up with no attributes.
            validarValorAtributoXML(ref nodoEmisor, "rfc", cfdi.DatosEmisor.RFC);
            validarValorAtributoXML(ref nodoEmisor, "nombre", cfdi.DatosEmisor.Nombre);

            XmlElement nodoDomicilioFiscal = xmlDocumento.CreateElement(PREFIJO_CFDI, "DomicilioFiscal", NAMESPACE_CFDI);
            validarValorAtributoXML(ref nodoDomicilioFiscal, "calle", cfdi.DatosEmisor.Calle);
            validarValorAtributoXML(ref nodoDomicilioFiscal, "noExterior", cfdi.DatosEmisor.NoExterior);
            validarValorAtributoXML(ref nodoDomicilioFiscal, "noInterior", cfdi.DatosEmisor.NoInterior);
            validarValorAtributoXML(ref nodoDomicilioFiscal, "colonia", cfdi.DatosEmisor.Colonia);
            validarValorAtributoXML(ref nodoDomicilioFiscal, "localidad", cfdi.DatosEmisor.Localidad);
            validarValorAtributoXML(ref nodoDomicilioFiscal, "referencia", cfdi.DatosEmisor.Referencia);
            validarValorAtributoXML(ref nodoDomicilioFiscal, "municipio", cfdi.DatosEmisor.Municipio);
            validarValorAtributoXML(ref nodoDomicilioFiscal, "estado", cfdi.DatosEmisor.Estado);
            validarValorAtributoXML(ref nodoDomicilioFiscal, "pais", cfdi.DatosEmisor.Pais);
            validarValorAtributoXML(ref nodoDomicilioFiscal, "codigoPostal", cfdi.DatosEmisor.CodigoPostal);

            // The address element is attached only if at least one of its fields produced an
            // attribute, so an issuer with no address data gets no DomicilioFiscal.
            if (nodoDomicilioFiscal.Attributes.Count > 0)
            {
                nodoEmisor.AppendChild(nodoDomicilioFiscal);
            }

            // ExpedidoEn is built only when branch data exists, and is attached under the same
            // at-least-one-attribute rule.
            if (cfdi.DatosExpedidoEn != null)
            {
                XmlElement nodoExpedidoEn = xmlDocumento.CreateElement(PREFIJO_CFDI, "ExpedidoEn", NAMESPACE_CFDI);
                validarValorAtributoXML(ref nodoExpedidoEn, "calle", cfdi.DatosExpedidoEn.Calle);
                validarValorAtributoXML(ref nodoExpedidoEn, "noExterior", cfdi.DatosExpedidoEn.NoExterior);
                validarValorAtributoXML(ref nodoExpedidoEn, "noInterior", cfdi.DatosExpedidoEn.NoInterior);
                validarValorAtributoXML(ref nodoExpedidoEn, "colonia", cfdi.DatosExpedidoEn.Colonia);
                validarValorAtributoXML(ref nodoExpedidoEn, "localidad", cfdi.DatosExpedidoEn.Localidad);
                validarValorAtributoXML(ref nodoExpedidoEn, "referencia", cfdi.DatosExpedidoEn.Referencia);
                validarValorAtributoXML(ref nodoExpedidoEn, "municipio", cfdi.DatosExpedidoEn.Municipio);
                validarValorAtributoXML(ref nodoExpedidoEn, "estado", cfdi.DatosExpedidoEn.Estado);
                validarValorAtributoXML(ref nodoExpedidoEn, "pais", cfdi.DatosExpedidoEn.Pais);
                validarValorAtributoXML(ref nodoExpedidoEn, "codigoPostal", cfdi.DatosExpedidoEn.CodigoPostal);
                if (nodoExpedidoEn.Attributes.Count > 0)
                {
                    nodoEmisor.AppendChild(nodoExpedidoEn);
                }
            }

			// Only version 3.2 writes a regime, and only the first entry of Regimenes is used.
			if (cfdi.Version == "3.2" && cfdi.DatosEmisor.Regimenes != null && cfdi.DatosEmisor.Regimenes.Length > 0)
			{
                XmlElement nodoRegimenFiscal = xmlDocumento.CreateElement(PREFIJO_CFDI, "RegimenFiscal", NAMESPACE_CFDI);
                validarValorAtributoXML(ref nodoRegimenFiscal, "Regimen", cfdi.DatosEmisor.Regimenes[0].Nombre);
                nodoEmisor.AppendChild(nodoRegimenFiscal);
			}


            nodoComprobanteCFDI.AppendChild(nodoEmisor);



            // Nodo Receptor
            XmlElement nodoReceptor = xmlDocumento.CreateElement(PREFIJO_CFDI, "Receptor", NAMESPACE_CFDI);
            // The receiver is built the same way as the issuer: name and RFC, then an address that
            // is attached only when non-empty.
            validarValorAtributoXML(ref nodoReceptor, "rfc", cfdi.DatosReceptor.RFC);
            validarValorAtributoXML(ref nodoReceptor, "nombre", cfdi.DatosReceptor.Nombre);
            

            XmlElement nodoDomicilio = xmlDocumento.CreateElement(PREFIJO_CFDI, "Domicilio", NAMESPACE_CFDI);
            validarValorAtributoXML(ref nodoDomicilio, "calle", cfdi.DatosReceptor.Calle);
            validarValorAtributoXML(ref nodoDomicilio, "noExterior", cfdi.DatosReceptor.NoExterior);
            validarValorAtributoXML(ref nodoDomicilio, "noInterior", cfdi.DatosReceptor.NoInterior);
            validarValorAtributoXML(ref nodoDomicilio, "colonia", cfdi.DatosReceptor.Colonia);
            validarValorAtributoXML(ref nodoDomicilio, "localidad", cfdi.DatosReceptor.Localidad);
            validarValorAtributoXML(ref nodoDomicilio, "referencia", cfdi.DatosReceptor.Referencia);
            validarValorAtributoXML(ref nodoDomicilio, "municipio", cfdi.DatosReceptor.Municipio);
            validarValorAtributoXML(ref nodoDomicilio, "estado", cfdi.DatosReceptor.Estado);
            validarValorAtributoXML(ref nodoDomicilio, "pais", cfdi.DatosReceptor.Pais);
            validarValorAtributoXML(ref nodoDomicilio, "codigoPostal", cfdi.DatosReceptor.CodigoPostal);

            if (nodoDomicilio.Attributes.Count > 0)
            {
                nodoReceptor.AppendChild(nodoDomicilio);
            }

            nodoComprobanteCFDI.AppendChild(nodoReceptor);


            // Nodo Conceptos

            XmlElement nodoConceptos = xmlDocumento.CreateElement(PREFIJO_CFDI, "Conceptos", NAMESPACE_CFDI);
			// Each concept becomes one Concepto element; Conceptos itself is appended even when
			// the list is empty.
			foreach (ConceptoComprobante concepto in cfdi.ConceptosComprobante)
			{

				XmlElement nodoConcepto = xmlDocumento.CreateElement(PREFIJO_CFDI, "Concepto", NAMESPACE_CFDI);
                // The quantity is written as stored text, while unit value and amount go through
                // FormatoMonedaXML and get four decimals.
                validarValorAtributoXML(ref nodoConcepto, "cantidad", concepto.Cantidad);
                validarValorAtributoXML(ref nodoConcepto, "unidad", concepto.Unidad);
                validarValorAtributoXML(ref nodoConcepto, "noIdentificacion", concepto.NoIdentificacion);
                validarValorAtributoXML(ref nodoConcepto, "descripcion", concepto.Descripcion);
                validarValorAtributoXML(ref nodoConcepto, "valorUnitario", FormatoMonedaXML(concepto.ValorUnitario));
                validarValorAtributoXML(ref nodoConcepto, "importe", FormatoMonedaXML(concepto.Importe));


				// Customs data becomes a child element of the concept, with a date-only value.
				if (concepto.InfoAduana != null)
				{
					// Nodo Informacion Aduanera
                    XmlElement nodoInformacionAduanera = xmlDocumento.CreateElement(PREFIJO_CFDI, "InformacionAduanera", NAMESPACE_CFDI);
                    validarValorAtributoXML(ref nodoInformacionAduanera, "numero", concepto.InfoAduana.Numero);
                    // string.Format has no placeholders to fill here, so the already formatted
                    // date passes through unchanged.
                    validarValorAtributoXML(ref nodoInformacionAduanera, "fecha",  string.Format(concepto.InfoAduana.Fecha.ToString("yyyy-MM-dd")));
                    validarValorAtributoXML(ref nodoInformacionAduanera, "aduana", concepto.InfoAduana.Aduana);
                    nodoConcepto.AppendChild(nodoInformacionAduanera);
				}

				// Education data is wrapped in a ComplementoConcepto element; the inner
				// instEducativas element declares its own prefix and schema location.
				if (concepto.InfoIedu != null)
				{
                    XmlElement nodoComplemento = xmlDocumento.CreateElement(PREFIJO_CFDI, "ComplementoConcepto", NAMESPACE_CFDI);
					if (concepto.InfoIedu != null)
					{
                        XmlElement nodoDonatarias = xmlDocumento.CreateElement(PREFIJO_IEDU, "instEducativas", NAMESPACE_IEDU);
                        nodoDonatarias.SetAttribute("xmlns:iedu", NAMESPACE_IEDU);
                        nodoDonatarias.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", "http://www.sat.gob.mx/iedu http://www.sat.gob.mx/sitio_internet/cfd/iedu/iedu.xsd");
                        validarValorAtributoXML(ref nodoDonatarias, "version", concepto.InfoIedu.Version);
                        validarValorAtributoXML(ref nodoDonatarias, "nombreAlumno", concepto.InfoIedu.NombreAlumno);
                        validarValorAtributoXML(ref nodoDonatarias, "CURP", concepto.InfoIedu.CURP);
                        validarValorAtributoXML(ref nodoDonatarias, "nivelEducativo", concepto.InfoIedu.NivelEducativo);
                        validarValorAtributoXML(ref nodoDonatarias, "autRVOE", concepto.InfoIedu.AutRVOE);
                        validarValorAtributoXML(ref nodoDonatarias, "rfcPago", concepto.InfoIedu.RfcPago);
                        nodoComplemento.AppendChild(nodoDonatarias);
					}
                    nodoConcepto.AppendChild(nodoComplemento);
				}


                nodoConceptos.AppendChild(nodoConcepto);

			}

            nodoComprobanteCFDI.AppendChild(nodoConceptos);


			// Nodo Impuestos
            XmlElement nodoImpuestos = xmlDocumento.CreateElement(PREFIJO_CFDI, "Impuestos",NAMESPACE_CFDI);

			if (Convert.ToDouble(cfdi.TotalImpuestosTrasladados) > 0)
			{
				
                validarValorAtributoXML(ref nodoImpuestos,"totalImpuestosTrasladados" ,FormatoMonedaXML(cfdi.TotalImpuestosTrasladados));
			}

			if (Convert.ToDouble(cfdi.TotalImpuestosRetenidos) > 0)
			{
                validarValorAtributoXML(ref nodoImpuestos, "totalImpuestosRetenidos", FormatoMonedaXML(cfdi.TotalImpuestosRetenidos));
			}


			// Retenciones is built only when the withholding total is positive and gathers entries
			// from three sources: type R entries of the tax list, IVARetenido and ISR.
			if (Convert.ToDouble(cfdi.TotalImpuestosRetenidos) > 0)
			{
				// Nodo Retenciones
                XmlElement nodoRetenciones = xmlDocumento.CreateElement(PREFIJO_CFDI, "Retenciones", NAMESPACE_CFDI);

				

				// Each source sits in its own try block, so an exception in one, such as a null
				// tax list or an unparseable amount, skips only that source and the others still
				// add their entries.
				try
				{
                    // Only entries of type R are withholdings; their amounts are reformatted to
                    // four decimals.
                    if (cfdi.Impuestos.ImpuestosCFD.Where(i => i.Tipo == TipoImpuesto.R).Count() > 0)
					{
						foreach (Impuesto impuesto in cfdi.Impuestos.ImpuestosCFD.Where(i => i.Tipo == TipoImpuesto.R))
						{
                            XmlElement nodoRetencion = xmlDocumento.CreateElement(PREFIJO_CFDI, "Retencion", NAMESPACE_CFDI);
                            validarValorAtributoXML(ref nodoRetencion, "impuesto", impuesto.NombreImpuesto);
                            validarValorAtributoXML(ref nodoRetencion, "importe", FormatoMonedaXML(impuesto.Importe));
                            nodoRetenciones.AppendChild(nodoRetencion);
						}
					}

				}
				catch { }

				try
				{
					// The IVA withholding is added only when its text parses to a positive number,
					// and its amount is written as stored, without FormatoMonedaXML.
					if(!string.IsNullOrEmpty(cfdi.IVARetenido) && Convert.ToDouble(cfdi.IVARetenido) > 0)
					{
                        XmlElement nodoRetencion = xmlDocumento.CreateElement(PREFIJO_CFDI,"Retencion",NAMESPACE_CFDI);
                        validarValorAtributoXML(ref nodoRetencion, "impuesto", "IVA");
						
                        validarValorAtributoXML(ref nodoRetencion, "importe", cfdi.IVARetenido);
                        nodoRetenciones.AppendChild(nodoRetencion);
					}
				}
				catch { }

				try
				{
					// ISR follows the same rule as IVA: added only when positive and written as
					// stored text.
					if (!string.IsNullOrEmpty(cfdi.ISR) && Convert.ToDouble(cfdi.ISR) > 0)
					{
                        XmlElement nodoRetencion = xmlDocumento.CreateElement(PREFIJO_CFDI, "Retencion", NAMESPACE_CFDI);
                        validarValorAtributoXML(ref nodoRetencion, "impuesto", "ISR");
                        validarValorAtributoXML(ref nodoRetencion, "importe", cfdi.ISR);
                        nodoRetenciones.AppendChild(nodoRetencion);
					}
				}
				catch { }

				// Attached once it holds any withholding, whether or not a source above failed.
				if (nodoRetenciones.ChildNodes.Count > 0)
				{
					nodoImpuestos.AppendChild(nodoRetenciones);
				}
			}

			// Traslados is built only when the transferred-tax total is positive and takes the
			// type T entries of the tax list; it is appended after Retenciones.
			if (Convert.ToDouble(cfdi.TotalImpuestosTrasladados) > 0)
			{
				// Nodo Trasladados
				XmlElement nodoTraslados = xmlDocumento.CreateElement(PREFIJO_CFDI, "Traslados",NAMESPACE_CFDI);

				foreach (Impuesto impuesto in cfdi.Impuestos.ImpuestosCFD.Where(t => t.Tipo == TipoImpuesto.T).ToList())
				{
                    XmlElement nodoTraslado = xmlDocumento.CreateElement(PREFIJO_CFDI, "Traslado", NAMESPACE_CFDI);
                    validarValorAtributoXML(ref nodoTraslado, "impuesto", impuesto.NombreImpuesto);
                    // The rate is formatted like an amount, so 16 becomes "16.0000".
                    validarValorAtributoXML(ref nodoTraslado, "tasa", FormatoMonedaXML(impuesto.Tasa));
                    validarValorAtributoXML(ref nodoTraslado, "importe", FormatoMonedaXML(impuesto.Importe));

					// Only a Traslado that received at least one attribute is kept; Traslados
					// itself is appended even if no entry survives.
					if (nodoTraslado.Attributes.Count > 0)
					{
						nodoTraslados.AppendChild(nodoTraslado);
					}
				}

				nodoImpuestos.AppendChild(nodoTraslados);
			}



            // Impuestos is always appended, even with no attributes or children.
            nodoComprobanteCFDI.AppendChild(nodoImpuestos);

			// Nodo Complemento

            XmlElement nodoComplemento1 = xmlDocumento.CreateElement(PREFIJO_CFDI, "Complemento", NAMESPACE_CFDI);
			// ImpuestosLocales is created only when at least one of the two local lists is
			// non-null and non-empty; && binds tighter than ||, so each list is tested on its own.
			if (cfdi.Complemento != null && cfdi.Complemento.ImpuestosLocales != null)
			{
                if (cfdi.Complemento.ImpuestosLocales.RetencionesLocales != null && cfdi.Complemento.ImpuestosLocales.RetencionesLocales.Count() > 0 || cfdi.Complemento.ImpuestosLocales.TrasladosLocales != null && cfdi.Complemento.ImpuestosLocales.TrasladosLocales.Count() > 0)
				{
					// Nodo ImpuestosLocales
                    XmlElement nodoImpuestosLocales = xmlDocumento.CreateElement(PREFIJO_IMPUESTOS_LOCALES, "ImpuestosLocales", NAMESPACE_IMPUESTOS_LOCALES);
                    nodoImpuestosLocales.SetAttribute("xmlns:implocal", NAMESPACE_IMPUESTOS_LOCALES);
                    nodoImpuestosLocales.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", "http://www.sat.gob.mx/implocal http://www.sat.gob.mx/sitio_internet/cfd/implocal/implocal.xsd");
                    nodoImpuestosLocales.SetAttribute("version", "1.0");
                    // Local totals use ToString("0.00") with the current culture, unlike
                    // FormatoMonedaXML, which writes four decimals with the invariant point; 12.5
                    // becomes "12.50".
                    validarValorAtributoXML(ref nodoImpuestosLocales, "TotaldeRetenciones", cfdi.Complemento.ImpuestosLocales.TotalRetenciones.ToString("0.00"));
                    validarValorAtributoXML(ref nodoImpuestosLocales, "TotaldeTraslados", cfdi.Complemento.ImpuestosLocales.TotalTraslados.ToString("0.00"));
					if (cfdi.Complemento.ImpuestosLocales.RetencionesLocales != null && cfdi.Complemento.ImpuestosLocales.RetencionesLocales.Length > 0)
					{
						foreach (RetencionLocal retencionLocal in cfdi.Complemento.ImpuestosLocales.RetencionesLocales)
						{
                            // Each local withholding becomes its own RetencionesLocales element,
                            // so the name repeats once per entry.
                            XmlElement nodoRetencionLocal = xmlDocumento.CreateElement(PREFIJO_IMPUESTOS_LOCALES, "RetencionesLocales", NAMESPACE_IMPUESTOS_LOCALES);
                            validarValorAtributoXML(ref nodoRetencionLocal, "ImpLocRetenido", retencionLocal.ImpuestoLocalRetencion);
                            validarValorAtributoXML(ref nodoRetencionLocal, "TasadeRetencion", retencionLocal.TasaRetencion.ToString("0.00"));
                            validarValorAtributoXML(ref nodoRetencionLocal, "Importe", retencionLocal.ImporteRetencion.ToString("0.00"));
							if (nodoRetencionLocal.Attributes.Count > 0)
							{
                                nodoImpuestosLocales.AppendChild(nodoRetencionLocal);
							}
						}
					}

					if (cfdi.Complemento.ImpuestosLocales.TrasladosLocales != null && cfdi.Complemento.ImpuestosLocales.TrasladosLocales.Length > 0)
					{
						foreach (TrasladoLocal trasladoLocal in cfdi.Complemento.ImpuestosLocales.TrasladosLocales)
						{
                            // Each local transferred tax likewise becomes its own TrasladosLocales
                            // element.
                            XmlElement nodoTrasladoLocal = xmlDocumento.CreateElement(PREFIJO_IMPUESTOS_LOCALES, "TrasladosLocales", NAMESPACE_IMPUESTOS_LOCALES);
                            validarValorAtributoXML(ref nodoTrasladoLocal, "ImpLocTrasladado", trasladoLocal.ImpuestoLocalTraslado);
                            validarValorAtributoXML(ref nodoTrasladoLocal, "TasadeTraslado", trasladoLocal.TasaTraslado.ToString("0.00"));
                            validarValorAtributoXML(ref nodoTrasladoLocal, "Importe", trasladoLocal.ImporteTraslado.ToString("0.00"));
							if (nodoTrasladoLocal.Attributes.Count > 0)
							{
                                nodoImpuestosLocales.AppendChild(nodoTrasladoLocal);
							}
						}
					}

                    nodoComplemento1.AppendChild(nodoImpuestosLocales);
				}
			}

			// The donee complement is written only when the comprobante type is DONATIVO and donee
			// data is present.
			if (cfdi.Complemento != null && cfdi.Complemento.Donatarias != null && cfdi.TipoCFD == TipoComprobante.DONATIVO)
			{
                XmlElement nodoDonatarias = xmlDocumento.CreateElement(PREFIJO_DONATARIAS, "Donatarias", NAMESPACE_DONATARIAS);
                nodoDonatarias.SetAttribute("xmlns:donat", NAMESPACE_DONATARIAS);
                nodoDonatarias.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", "http://www.sat.gob.mx/donat http://www.sat.gob.mx/sitio_internet/cfd/donat/donat11.xsd");
                validarValorAtributoXML(ref nodoDonatarias, "version", cfdi.Complemento.Donatarias.Version);
                validarValorAtributoXML(ref nodoDonatarias, "noAutorizacion", cfdi.Complemento.Donatarias.NumeroAutorizacion);
                // A null authorization date formats to an empty string, so that attribute is
                // omitted.
                validarValorAtributoXML(ref nodoDonatarias, "fechaAutorizacion", String.Format("{0:yyyy-MM-dd}", cfdi.Complemento.Donatarias.FechaAutorizacion));
                validarValorAtributoXML(ref nodoDonatarias, "leyenda", cfdi.Complemento.Donatarias.Leyenda);

                if (nodoDonatarias.Attributes.Count > 0)
                {
                    nodoComplemento1.AppendChild(nodoDonatarias);
                }
			}
			// The stamp is added only when a UUID exists; its attributes are set directly, so
			// empty values are still written.
			if (cfdi.TimbreFiscal != null && cfdi.TimbreFiscal.UUID != null)
			{				
                XmlElement nodoTimbreFiscalDigital = xmlDocumento.CreateElement(PREFIJO_TIMBRADO_FISCAL_DIGITAL, "TimbreFiscalDigital", NAMESPACE_TIMBRADO_FISCAL_DIGITAL);
                nodoTimbreFiscalDigital.SetAttribute("xmlns:tfd", NAMESPACE_TIMBRADO_FISCAL_DIGITAL);
                nodoTimbreFiscalDigital.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", "http://www.sat.gob.mx/TimbreFiscalDigital http://www.sat.gob.mx/sitio_internet/TimbreFiscalDigital/TimbreFiscalDigital.xsd");
                nodoTimbreFiscalDigital.SetAttribute("version", cfdi.TimbreFiscal.version);
                nodoTimbreFiscalDigital.SetAttribute("FechaTimbrado",  cfdi.TimbreFiscal.fechaTimbrado.ToString("yyyy-MM-ddTHH:mm:ss"));

                nodoTimbreFiscalDigital.SetAttribute("selloCFD", cfdi.TimbreFiscal.selloCFD);
                nodoTimbreFiscalDigital.SetAttribute("selloSAT", cfdi.TimbreFiscal.selloSAT);
                nodoTimbreFiscalDigital.SetAttribute("noCertificadoSAT", cfdi.TimbreFiscal.noCertificadoSAT);
                nodoTimbreFiscalDigital.SetAttribute("UUID", cfdi.TimbreFiscal.UUID);

                nodoComplemento1.AppendChild(nodoTimbreFiscalDigital);
			}
            
            // Complemento is appended even when none of the three blocks above added a child.
            nodoComprobanteCFDI.AppendChild(nodoComplemento1);

            // The addenda goes after Complemento, inside the cfdi Addenda element.
            if (incluirAddendaFE)
            {
                XmlElement nodoAddenda = xmlDocumento.CreateElement(PREFIJO_CFDI, "Addenda", NAMESPACE_CFDI);
                AddendaFE addenda = new AddendaFE(cfdi.IDComprobante);
                // InnerXml parses the serialized addenda text, so it must be well-formed XML or an
                // XmlException is thrown.
                nodoAddenda.InnerXml = addenda.Serialize();
                nodoComprobanteCFDI.AppendChild(nodoAddenda);
            }

            // The root is attached last, after the optional declaration, and OuterXml returns the
            // whole document as one unindented string.
            xmlDocumento.AppendChild(nodoComprobanteCFDI);
            return xmlDocumento.OuterXml;
		}
		

        /// <summary>
        /// Sets an attribute only when the value has visible content: it trims both ends and
        /// collapses every run of whitespace, including line breaks, into one space. For example, "
        /// Av.  Juárez \n 10 " becomes "Av. Juárez 10", and a value of only spaces ends up empty
        /// and is not written.
        /// </summary>
        private void validarValorAtributoXML(ref XmlElement nodo, string strTag, string strTagValue)
		{
			// Se guarda el atributo solo si no es nulo ni vacío
			if (!string.IsNullOrEmpty(strTagValue))
			{
				// Limpieza de espacios
				strTagValue = strTagValue.TrimStart();
				strTagValue = strTagValue.TrimEnd();
				strTagValue = Regex.Replace(strTagValue, @"\s+", " ");
                // Needed because a whitespace-only value passes the first check but is empty after
                // trimming.
                if (strTagValue != "")
                {
                    nodo.SetAttribute(strTag, strTagValue);
                }
			}
		}

		/// <summary>
		/// Turns an amount string into XML number text with four decimals; null returns "", which
		/// makes validarValorAtributoXML omit the attribute.
		/// </summary>
		private String FormatoMonedaXML(String strValor)
		{
			if (strValor != null)
			{
				strValor = strValor.TrimEnd();
				strValor = strValor.TrimStart();
				// The amount is read as the machine writes it, in its regional settings, and
				// written with the point that XML numbers need.
				return	Convert.ToDouble(strValor).ToString("0.0000", System.Globalization.CultureInfo.InvariantCulture);
			}

			return "";
		}
        
        

	}
}
