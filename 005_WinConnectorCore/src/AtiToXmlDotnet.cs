/*
 * Converts a fixed-column text file into an XML invoice document and returns it as a string. In
 * the file, marker lines open each section, and each data line has a field name at its start with
 * the value from character 70 onward. atitoXMLComprobante reads the file and cuts it into sections
 * with obtenerLinea. It passes each section to a builder, and every builder adds Comprobante,
 * Emisor, Receptor, Conceptos or Impuestos content to one shared XmlDocument. Call order matters:
 * later builders look up the Comprobante element, and the tax steps attach attributes to Concepto
 * elements by position. obtenerSerie, or the Serie setter, fills _serie, which supplies the serie
 * when the header section has none.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.IO;

namespace WinConnector.Core
{
	/// <summary>
	/// Holds no state besides _serie. Each atitoXMLComprobante call builds a fresh XmlDocument, so
	/// one instance can convert several files in turn as long as _serie suits each of them.
	/// </summary>
	public class AtiToXmlDotnet
	{
		/// <summary>
		/// Fallback serie used by crearNodoComprobante when the header section has no SERIE value.
		/// It is null until obtenerSerie or the setter assigns it.
		/// </summary>
		private string _serie;

		public string Serie
		{
			set
			{
               _serie = value;
			}
			get
			{
				return _serie;
			}
		}

		/// <summary>
		/// Picks the serie for this file's branch and voucher type out of a Series list of entries
		/// separated by ';'. For example, take Series "A:F=X,N=Y;B:F=Z,N=W" with branch B and type
		/// EGRESO. The entry "B:F=Z,N=W" loses "B:" and splits into ["F=Z","N=W"], and index 1
		/// without "N=" gives W. INGRESO would take index 0 without "F=" and give Z.
		/// </summary>
		public void obtenerSerie(String Series, string archivoEntrada)
		{
			List<String> lineas = StreamtoList(archivoEntrada);

			// Values are read from column 70 on. Remove throws for a matching line shorter than 70
			// characters, and a file without the line makes the [0] below throw.
			List<Campo<string>> emitidaRecibida = (from linea in lineas
													where linea.ToUpper().StartsWith("TIPODECOMPROBANTE")
													select new Campo<string>(linea.Remove(0, 70))).ToList();


			List<Campo<string>> nSucursal = (from linea in lineas
											where linea.ToUpper().StartsWith("NUMERODESUCURSAL")
											select new Campo<string>(linea.Remove(0, 70))).ToList();

			String[] s = Series.Split(';');

			// Only the first NUMERODESUCURSAL line counts. It is uppercased while Series is not,
			// so an entry must spell the branch in uppercase for Contains and Replace to find it.
			String sucursal = nSucursal[0].dato.ToUpper();

			// Contains is a substring test, so branch 1 also matches an entry for branch 11.
			// series[0] is the first entry that matches, and having none makes the index below
			// throw.
			var series = (from linea in s
							where linea.Contains(sucursal)
							select new Campo<string[]>(linea.Replace(sucursal + ":", "").Split(','))).ToArray();

			// The comparison is exact after uppercasing, so spaces after the value prevent a
			// match. A type other than INGRESO or EGRESO leaves _serie as it was.
			if (emitidaRecibida[0].dato.ToUpper() == "INGRESO")
			{
				_serie = series[0].dato[0].Replace("F=", "").ToString();
			}

			if (emitidaRecibida[0].dato.ToUpper() == "EGRESO")
			{
				_serie = series[0].dato[1].Replace("N=", "").ToString();
			}
		}

		/// <summary>
		/// Reads the file at archivoAti and builds the whole invoice XML from it. Each section is
		/// cut out by its start and end markers and passed to the builder for that part, and the
		/// serialized document is returned.
		/// </summary>
		public string atitoXMLComprobante(string archivoAti)
		{
			List<String> lineas = StreamtoList(archivoAti);

			var archivoLineaComprobante = new List<String>();
			var archivoLineaEmisor = new List<String>();
			var archivoLineaReceptor = new List<String>();
			var archivoLineaConceptos = new List<String>();
			var archivoLineaTotalesTraslados = new List<String>();
			var archivoLineaTotalesRetenidos = new List<String>();
			var archivoLineaTotal = new List<String>();

			XmlDocument docXml = new XmlDocument();
			XmlDeclaration dec = docXml.CreateXmlDeclaration("1.0", "utf-8", string.Empty);
			docXml.AppendChild(dec);
			// The header section is the lines between /INICIO and /Comprobante/Emisor. Comprobante
			// must be created first, because every later builder finds it by tag name and appends
			// to it.
			archivoLineaComprobante = obtenerLinea(lineas, Grupos.INICIO, Grupos.EMISOR);
			crearNodoComprobante(ref docXml, archivoLineaComprobante);
			archivoLineaEmisor = new List<string>();
			archivoLineaEmisor = obtenerLinea(lineas, Grupos.EMISOR, Grupos.RECEPTOR);
			crearNodoEmisor(ref docXml, archivoLineaEmisor);
			archivoLineaReceptor = new List<string>();
			archivoLineaReceptor = obtenerLinea(lineas, Grupos.RECEPTOR, Grupos.CONCEPTOS);
			crearNodoReceptor(ref docXml, archivoLineaReceptor);
			archivoLineaConceptos = new List<string>();
			archivoLineaConceptos = obtenerLinea(lineas, Grupos.CONCEPTOS, Grupos.IMPUESTOS);
			crearNodoConceptos(ref docXml, archivoLineaConceptos);
			// Must follow crearNodoConceptos, because it appends to the Conceptos element. Its
			// Concepto, if created, comes last in document order and so takes the last index in
			// the per-concept tax steps.
			CrearConceptoDescuento(ref docXml, lineas);
			archivoLineaTotal = new List<string>();
			// This range starts at /Comprobante/Impuestos and runs to /FIN, so it also holds the
			// Retenciones and Traslados lines. totalImpuestos picks only the total lines out of
			// it.
			archivoLineaTotal = obtenerLinea(lineas, Grupos.IMPUESTOS, Grupos.FIN);
			totalImpuestos(ref docXml, archivoLineaTotal);
			archivoLineaTotalesTraslados = new List<string>();
			archivoLineaTotalesTraslados = obtenerLinea(lineas, Grupos.IMPUESTOSTRASLADOS, Grupos.TOTALES);
			// A Traslados section shorter than four lines is skipped, so no Concepto gets traslado
			// attributes.
			if(archivoLineaTotalesTraslados.Count>= 4)
			impuestosTraslados(ref docXml, archivoLineaTotalesTraslados);
			archivoLineaTotalesRetenidos = new List<string>();
			// obtenerLinea stops at the first line containing the Traslados marker, even before
			// its start marker is seen. A Retenciones block placed after the Traslados block
			// therefore gives an empty list, and this step is skipped.
			archivoLineaTotalesRetenidos = obtenerLinea(lineas, Grupos.IMPUESTOSRETENIDOS, Grupos.IMPUESTOSTRASLADOS);
			if(archivoLineaTotalesRetenidos.Count>=4)
			impuestosRetenidos(ref docXml, archivoLineaTotalesRetenidos);
			return docXml.OuterXml;
		}

		/// <summary>
		/// Takes a DESCUENTO value from the header section and, if there is one, adds a Concepto
		/// with quantity 1 and the amount negated by a leading minus. A value of 50.00 gives
		/// valorUnitario and importe of -50.00. MOTIVODESCUENTO does not start with DESCUENTO, so
		/// the two prefix tests never pick each other's line.
		/// </summary>
		private void CrearConceptoDescuento(ref XmlDocument docXml, List<string> archivoCompleto)
		{
			var lineaDescuento = obtenerLinea(archivoCompleto, Grupos.INICIO, Grupos.EMISOR);
			var montoDescuento = (from linea in lineaDescuento
								  where linea.ToUpper().StartsWith("DESCUENTO")
							 && linea.Length > 70
								  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (montoDescuento.Count > 0)
			{
				XmlElement concepto = docXml.CreateElement("Concepto");
				concepto.SetAttribute("cantidad", "1");
				concepto.SetAttribute("unidad", "S/N");
				concepto.SetAttribute("noIdentificacion", "S/N");
				var motivoDescuento = (from linea in lineaDescuento
									   where linea.ToUpper().StartsWith("MOTIVODESCUENTO")
									   && linea.Length > 70
									   select new Campo<string>(linea.Remove(0, 70))).ToList();
				if (motivoDescuento.Count > 0)
				{
					// MOTIVODESCUENTO becomes the description when present; otherwise the fixed
					// text Descuento is used.
					concepto.SetAttribute("descripcion", motivoDescuento[0].dato.ToString());
				}
				else {
					concepto.SetAttribute("descripcion", "Descuento");
				}
				concepto.SetAttribute("valorUnitario", "-" + montoDescuento[0].dato.ToString());
				concepto.SetAttribute("importe", "-" + montoDescuento[0].dato.ToString());
				// Needs the Conceptos element built earlier. Without it, the node list has no item
				// 0, the indexer returns null, and the call throws.
				docXml.GetElementsByTagName("Conceptos")[0].AppendChild(concepto);
			}
		}

		/// <summary>
		/// Follows the same marker pattern as crearNodoConceptos. Each exact lowercase
		/// /comprobante/conceptos/concepto/informacionaduanera line closes an InformacionAduanera
		/// element built from the numero, fecha and aduana lines read before it. It then attaches
		/// that element to the Concepto at the same position in document order.
		/// </summary>
		private void informacionAduanera(ref XmlDocument docXml, List<String> listaConceptos)
		{
			var listaAduanera = (from linea in listaConceptos
								 where linea.StartsWith("/comprobante/conceptos/concepto/informacionaduanera")
								 select new Campo<String>(linea)).ToList();
			// Runs only when at least one such marker line is present in the given lines.
			if (listaAduanera.Count() >= 1)
			{
				int i = 0;
				XmlElement elemento = docXml.CreateElement("InformacionAduanera");
				XmlAttribute aduana = docXml.CreateAttribute("aduana");
				XmlAttribute numero = docXml.CreateAttribute("numero");
				XmlAttribute fecha = docXml.CreateAttribute("fecha");
				XmlNodeList conceptos = docXml.GetElementsByTagName("Concepto");
				// Drops the first line and any DESCRIPCIONTEXTOLIBRE lines. The marker appended
				// next closes the last block, so its values are not lost.
				listaConceptos = (from c in listaConceptos.Skip(1)
								  where !c.ToUpper().Contains("DESCRIPCIONTEXTOLIBRE")
								  select c).ToList<String>();
				listaConceptos.Add("/comprobante/conceptos/concepto/informacionaduanera");
				foreach (String nodo in listaConceptos)
				{
					if (nodo == "/comprobante/conceptos/concepto/informacionaduanera")
					{
						#region Crea Nodos InformacionAduanera
						// i counts the markers seen, so the n-th marker feeds the n-th Concepto.
						// The element and its attributes are then recreated so that the next
						// Concepto receives its own instances.
						XmlNode nodoConcepto = conceptos[i];
						elemento.Attributes.Append(aduana);
						elemento.Attributes.Append(numero);
						elemento.Attributes.Append(fecha);
						nodoConcepto.AppendChild(elemento);
						aduana = docXml.CreateAttribute("aduana");
						numero = docXml.CreateAttribute("numero");
						fecha = docXml.CreateAttribute("fecha");
						elemento = docXml.CreateElement("InformacionAduanera");
						i++;
						#endregion
					}
					else
					{
						if (nodo.ToUpper().StartsWith("NUMERO"))
						{
							numero.Value = nodo.Remove(0, 70);
						}
						if (nodo.ToUpper().StartsWith("FECHA"))
						{
							// Removes the literal text .00% and surrounding spaces from the date
							// value.
							fecha.Value = nodo.Remove(0, 70).Replace(".00%", "").Trim();
						}
						if (nodo.ToUpper().StartsWith("ADUANA"))
						{
							aduana.Value = nodo.Remove(0, 70);
						}
					}
				}
			}
		}

		/// <summary>
		/// Builds the Impuestos element under Comprobante. Each total attribute is added only when
		/// a line has a value past column 70, and only the first such line counts. The element is
		/// appended even when neither total is found.
		/// </summary>
		private void totalImpuestos(ref XmlDocument docXml, List<String> listatotalimpuestos)
		{
			XmlElement elemento = docXml.CreateElement("Impuestos");
			XmlAttribute importeImpuestosTraslados = docXml.CreateAttribute("totalImpuestosTrasladados");
			XmlAttribute importeImpuestosRetenidos = docXml.CreateAttribute("totalImpuestosRetenidos");
			var importeTrasladados = (from linea in listatotalimpuestos
									  where linea.ToUpper().StartsWith("TOTALIMPUESTOSTRASLADADOS")
						   && linea.Length > 70
									  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (importeTrasladados.Count() > 0)
			{
				importeImpuestosTraslados.Value = importeTrasladados[0].dato.ToString();
				elemento.Attributes.Append(importeImpuestosTraslados);
			}
			var importeRetenidos = (from linea in listatotalimpuestos
			                        where linea.ToUpper().StartsWith("TOTALIMPUESTOSRETENIDOS")
			                        && linea.Length > 70
			                        select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (importeRetenidos.Count() > 0)
			{
				importeImpuestosRetenidos.Value = importeRetenidos[0].dato.ToString();
				elemento.Attributes.Append(importeImpuestosRetenidos);
			}
			docXml.GetElementsByTagName("Comprobante")[0].AppendChild(elemento);
		}

		/// <summary>
		/// Writes retention tax type and amount onto Concepto elements, matched by position, using
		/// the same marker scheme as impuestosTraslados.
		/// </summary>
		private void impuestosRetenidos(ref XmlDocument docXml, List<String> listaRetenciones)
		{
			var listaRetenidos = (from linea in listaRetenciones
								  where linea.ToUpper().StartsWith("TIPOIMPUESTO")
							&& linea.Length > 70
								  select new Campo<String>(linea)).ToList();
			// Proceeds only if some TIPOIMPUESTO line has a value. The caller has already required
			// at least four lines.
			if (listaRetenidos.Count() > 0)
			{
				int i = 0;
				XmlAttribute tipoImpuesto = docXml.CreateAttribute("impuestoRetenidoConcepto");
				XmlAttribute importe = docXml.CreateAttribute("importeImpuestoRetenidoConcepto");
				XmlNodeList conceptos = docXml.GetElementsByTagName("Concepto");
				// Skipping the first line and appending a closing marker makes each exact
				// /Comprobante/Impuestos/Retenciones/Retencion line close the values read before
				// it. For example, with lines [marker, TipoImpuesto, Importe, marker,
				// TipoImpuesto, Importe], the first pair goes to Concepto 0 and the second to
				// Concepto 1.
				listaRetenciones = (from c in listaRetenciones.Skip(1)
									select c).ToList<String>();
				listaRetenciones.Add("/Comprobante/Impuestos/Retenciones/Retencion");
				foreach (String nodo in listaRetenciones)
				{
					if (nodo == "/Comprobante/Impuestos/Retenciones/Retencion")
					{
						// conceptos is the list of all Concepto elements in document order,
						// including a discount Concepto. If there are more markers than elements,
						// conceptos[i] is null.
						XmlNode nodoConcepto = conceptos[i];
						// The attributes are appended even if no line set their value. Appending
						// an attribute whose name the element already has replaces the old one.
						nodoConcepto.Attributes.Append(tipoImpuesto);
						nodoConcepto.Attributes.Append(importe);
						tipoImpuesto = docXml.CreateAttribute("impuestoRetenidoConcepto");
						importe = docXml.CreateAttribute("importeImpuestoRetenidoConcepto");
						i++;
					}
					else
					{
						if (nodo.ToUpper().StartsWith("TIPOIMPUESTO"))
						{
							tipoImpuesto.Value = nodo.Remove(0, 70);
						}
						// IMPORTE is a case-insensitive prefix test, so the last such line before
						// the marker sets the amount.
						if (nodo.ToUpper().StartsWith("IMPORTE"))
						{
							importe.Value = nodo.Remove(0, 70);
						}
					}
				}
			}
		}

		/// <summary>
		/// Adds traslado tax type, rate and amount to Concepto elements by position. Each exact
		/// /Comprobante/Impuestos/Traslados/traslado line closes the values read before it, and i
		/// selects the target Concepto. The caller runs this only when the section has at least
		/// four lines.
		/// </summary>
		private void impuestosTraslados(ref XmlDocument docXml, List<String> listaTrasladados)
		{
			int i = 0;
			XmlAttribute tipoImpuesto = docXml.CreateAttribute("impuestoTrasladadoConcepto");
			XmlAttribute tasa = docXml.CreateAttribute("tasaImpuestoTrasladadoConcepto");
			XmlAttribute importe = docXml.CreateAttribute("importeImpuestoTrasladadoConcepto");
			XmlNodeList conceptos = docXml.GetElementsByTagName("Concepto");
			// Dropping the first line and appending a closing marker makes every block, including
			// the last, end in a marker that flushes it.
			listaTrasladados = (from c in listaTrasladados.Skip(1)
								select c).ToList<String>();
			listaTrasladados.Add("/Comprobante/Impuestos/Traslados/traslado");
			foreach (String nodo in listaTrasladados)
			{
				if (nodo == "/Comprobante/Impuestos/Traslados/traslado")
				{
					XmlNode nodoConcepto = conceptos[i];
					nodoConcepto.Attributes.Append(tipoImpuesto);
					nodoConcepto.Attributes.Append(tasa);
					nodoConcepto.Attributes.Append(importe);
					// New attribute objects are made after each flush, so the next Concepto does
					// not receive the instances just attached.
					tipoImpuesto = docXml.CreateAttribute("impuestoTrasladadoConcepto");
					tasa = docXml.CreateAttribute("tasaImpuestoTrasladadoConcepto");
					importe = docXml.CreateAttribute("importeImpuestoTrasladadoConcepto");
					i++;
				}
				else
				{
					if (nodo.ToUpper().StartsWith("TIPOIMPUESTO"))
					{
						tipoImpuesto.Value = nodo.Remove(0, 70);
					}
					if (nodo.ToUpper().StartsWith("TASA"))
					{
						// The literal .00% is removed and spaces are trimmed, so 16.00% becomes
						// 16. A rate such as 16.50% contains no .00% and keeps its percent sign.
						tasa.Value = nodo.Remove(0, 70).Replace(".00%", "").Trim();
					}
					if (nodo.ToUpper().StartsWith("IMPORTE"))
					{
						importe.Value = nodo.Remove(0, 70);
					}
				}
			}
		}

		/// <summary>
		/// Builds one Concepto per block of lines, where a block ends at an exact
		/// /Comprobante/Conceptos/Concepto line. For example, with [marker, Cantidad, Importe,
		/// marker, Cantidad, Importe], dropping the first line and appending a marker leaves
		/// [Cantidad, Importe, marker, Cantidad, Importe, marker], which yields two Concepto
		/// elements. Dropping the first line avoids an empty leading Concepto when the section
		/// opens with a marker.
		/// </summary>
		private void crearNodoConceptos(ref XmlDocument docXml, List<string> listaConceptos)
		{
			XmlElement Conceptos = docXml.CreateElement("Conceptos");
			XmlElement Concepto = docXml.CreateElement("Concepto");
			// A line starting with DESCRIPCIONTEXTOLIBRE would also pass the DESCRIPCION prefix
			// test below and overwrite the description, so such lines are removed first.
			listaConceptos = (from c in listaConceptos.Skip(1)
								where !c.ToUpper().Contains("DESCRIPCIONTEXTOLIBRE")
                              select c).ToList<String>();
			listaConceptos.Add("/Comprobante/Conceptos/Concepto");
			foreach (String nodo in listaConceptos)
			{
				if (nodo == "/Comprobante/Conceptos/Concepto")
				{
					// The finished element is attached, and a fresh one collects the next block.
					// Fields set since the previous marker all belong to it.
					Conceptos.AppendChild(Concepto);
					Concepto = docXml.CreateElement("Concepto");
				}
				else
				{
					// Each test is a case-insensitive prefix match, with the value taken from
					// column 70. A repeated field overwrites the earlier one, and a matching line
					// shorter than 70 characters makes Remove throw.
					if (nodo.ToUpper().StartsWith("CANTIDAD"))
					{
						Concepto.SetAttribute("cantidad", nodo.Remove(0, 70));
					}
					if (nodo.ToUpper().StartsWith("UNIDAD"))
					{
						Concepto.SetAttribute("unidad", nodo.Remove(0, 70));
					}
					if (nodo.ToUpper().StartsWith("NOIDENTIFICACION"))
					{
						Concepto.SetAttribute("noIdentificacion", nodo.Remove(0, 70));
					}
					if (nodo.ToUpper().StartsWith("DESCRIPCION"))
					{
						Concepto.SetAttribute("descripcion", nodo.Remove(0, 70));
					}
					if (nodo.ToUpper().StartsWith("VALORUNITARIO"))
					{
						Concepto.SetAttribute("valorUnitario", nodo.Remove(0, 70));
					}
					if (nodo.ToUpper().StartsWith("IMPORTE"))
					{
						Concepto.SetAttribute("importe", nodo.Remove(0, 70));
					}
				}
			}

			// Conceptos is appended even when no Concepto was built.
			docXml.GetElementsByTagName("Comprobante")[0].AppendChild(Conceptos);
		}

		/// <summary>
		/// Builds Receptor with its address. rfc, nombre and pais are required: a missing line
		/// makes [0] throw. Every other address field is added only when its line has text past
		/// column 70.
		/// </summary>
		private void crearNodoReceptor(ref XmlDocument docXml, List<String> listaReceptor)
		{
			XmlElement Receptor = docXml.CreateElement("Receptor");
			XmlElement ReceptorDomicilio = docXml.CreateElement("Domicilio");
			var rfc = (from linea in listaReceptor
					   where linea.ToUpper().StartsWith("RFC")
					   select new Campo<string>(linea.Remove(0, 70))).ToList();
			Receptor.SetAttribute("rfc", rfc[0].dato.ToString());

			var nombre = (from linea in listaReceptor
						  where linea.ToUpper().StartsWith("NOMBRE")
						  select new Campo<string>(linea.Remove(0, 70))).ToList();
			Receptor.SetAttribute("nombre", nombre[0].dato.ToString());
			var calle = (from linea in listaReceptor
						 where linea.ToUpper().StartsWith("CALLE")
						 && linea.Length > 70
						 select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (calle.Count() > 0)
			{
				ReceptorDomicilio.SetAttribute("calle", calle[0].dato.ToString());
			}
			var noExterior = (from linea in listaReceptor
							  where linea.ToUpper().StartsWith("NOEXTERIOR")
							  && linea.Length > 70
							  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (noExterior.Count() > 0)
			{
				ReceptorDomicilio.SetAttribute("noExterior", noExterior[0].dato.ToString());
			}
			var noInterior = (from linea in listaReceptor
							  where linea.ToUpper().StartsWith("NOINTERIOR")
							  && linea.Length > 70
							  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (noInterior.Count() > 0)
			{
				ReceptorDomicilio.SetAttribute("noInterior", noInterior[0].dato.ToString());
			}
			var colonia = (from linea in listaReceptor
						   where linea.ToUpper().StartsWith("COLONIA")
						   && linea.Length > 70
						   select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (colonia.Count > 0)
			{
				ReceptorDomicilio.SetAttribute("colonia", colonia[0].dato.ToString());
			}
			var localidad = (from linea in listaReceptor
							 where linea.ToUpper().StartsWith("LOCALIDAD")
						&& linea.Length > 70
							 select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (localidad.Count > 0)
			{
				ReceptorDomicilio.SetAttribute("localidad", localidad[0].dato.ToString());
			}
			var municipio = (from linea in listaReceptor
							 where linea.ToUpper().StartsWith("MUNICIPIO")
						&& linea.Length > 70
							 select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (municipio.Count > 0)
			{
				ReceptorDomicilio.SetAttribute("municipio", municipio[0].dato.ToString());
			}
			var estado = (from linea in listaReceptor
						  where linea.ToUpper().StartsWith("ESTADO")
						  && linea.Length > 70
						  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (estado.Count > 0)
			{
				ReceptorDomicilio.SetAttribute("estado", estado[0].dato.ToString());
			}
			var pais = (from linea in listaReceptor
						where linea.ToUpper().StartsWith("PAIS")
						select new Campo<string>(linea.Remove(0, 70))).ToList();
			ReceptorDomicilio.SetAttribute("pais", pais[0].dato.ToString());
			var cp = (from linea in listaReceptor
					  where linea.ToUpper().StartsWith("CODIGOPOSTAL")
					  && linea.Length > 70
					  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (cp.Count > 0)
			{
				ReceptorDomicilio.SetAttribute("codigoPostal", cp[0].dato.ToString());
			}
			// Domicilio is always attached and carries at least pais.
			Receptor.AppendChild(ReceptorDomicilio);
			docXml.GetElementsByTagName("Comprobante")[0].AppendChild(Receptor);
		}

		/// <summary>
		/// Builds Emisor with rfc and nombre, a DomicilioFiscal, an optional ExpedidoEn and a
		/// RegimenFiscal. rfc, nombre and a REGIMEN line are required, and a missing one makes [0]
		/// throw.
		/// </summary>
		private void crearNodoEmisor(ref XmlDocument docXml, List<String> listaEmisor)
		{
			XmlElement Emisor = docXml.CreateElement("Emisor");

			var rfc = (from linea in listaEmisor
					   where linea.ToUpper().StartsWith("RFC")
					   select new Campo<string>(linea.Remove(0, 70))).ToList();
			// Only the emitter RFC is uppercased; the receptor RFC is kept as written.
			Emisor.SetAttribute("rfc", rfc[0].dato.ToUpper());
			var nombre = (from linea in listaEmisor
						  where linea.ToUpper().StartsWith("NOMBRE")
						  select new Campo<string>(linea.Remove(0, 70))).ToList();
			Emisor.SetAttribute("nombre", nombre[0].dato.ToString());
			var archivoAti = new List<string>();
			// obtenerLinea left the start marker out of this section, so it is put back at index 0
			// for the nested call below to find a start. This changes the caller's list.
			listaEmisor.Insert(0, "/Comprobante/Emisor");
			// The fiscal address lines run up to the first line containing
			// /Comprobante/Emisor/Regimenes. Without such a line they run to the end of the
			// section.
			archivoAti = obtenerLinea(listaEmisor, Grupos.EMISOR, Grupos.REGIMENES);
			Emisor.AppendChild(crearNodoEmisorDomicilio(ref docXml, archivoAti));
			// This presence test ignores case, but obtenerLinea needs the exact
			// /Comprobante/Emisor/ExpedidoEn line to begin copying.
			var buscaExpedido = (from linea in listaEmisor
								 where linea.ToUpper().StartsWith("/COMPROBANTE/EMISOR/EXPEDIDOEN")
								 select new Campo<string>(linea)).ToList();
			if (buscaExpedido.Count() > 0)
			{
				// The emitter section holds no /Comprobante/Receptor line, because obtenerLinea
				// stopped before it. This range therefore runs from ExpedidoEn to the end of the
				// emitter lines.
				archivoAti = obtenerLinea(listaEmisor, Grupos.EXPEDIDOEN, Grupos.RECEPTOR);
				Emisor.AppendChild(crearNodoEmisorExpedidoEn(ref docXml, archivoAti));
			}
			XmlElement Regimen = docXml.CreateElement("RegimenFiscal");
			// Searches the whole emitter section, and only the first REGIMEN line becomes
			// RegimenFiscal.
			var fiscal = (from linea in listaEmisor
						  where linea.ToUpper().StartsWith("REGIMEN")
						  select new Campo<string>(linea.Remove(0, 70))).ToList();
			Regimen.SetAttribute("Regimen", fiscal[0].dato.ToString());
			Emisor.AppendChild(Regimen);
			docXml.GetElementsByTagName("Comprobante")[0].AppendChild(Emisor);
		}

		/// <summary>
		/// Builds ExpedidoEn. calle and pais are required and make [0] throw when absent. colonia,
		/// localidad, municipio, estado and codigoPostal are added only when their line has text
		/// past column 70. Exterior and interior numbers are not read here.
		/// </summary>
		private XmlElement crearNodoEmisorExpedidoEn(ref XmlDocument docXml, List<String> listaEmisorDomicilio)
		{
			XmlElement Domicilio = docXml.CreateElement("ExpedidoEn");
			var calle = (from linea in listaEmisorDomicilio
						 where linea.ToUpper().StartsWith("CALLE")
						 select new Campo<string>(linea.Remove(0, 70))).ToList();
			Domicilio.SetAttribute("calle", calle[0].dato.ToString());
			var colonia = (from linea in listaEmisorDomicilio
						   where linea.ToUpper().StartsWith("COLONIA")
						   && linea.Length > 70
						   select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (colonia.Count() > 0)
			{
				Domicilio.SetAttribute("colonia", colonia[0].dato.ToString());
			}
			var localidad = (from linea in listaEmisorDomicilio
							 where linea.ToUpper().StartsWith("LOCALIDAD")
						&& linea.Length > 70
							 select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (localidad.Count() > 0)
			{
				Domicilio.SetAttribute("localidad", localidad[0].dato.ToString());
			}
			var municipio = (from linea in listaEmisorDomicilio
							 where linea.ToUpper().StartsWith("MUNICIPIO")
						&& linea.Length > 70
							 select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (municipio.Count() > 0)
			{
				Domicilio.SetAttribute("municipio", municipio[0].dato.ToString());
			}
			var estado = (from linea in listaEmisorDomicilio
						  where linea.ToUpper().StartsWith("ESTADO")
						  && linea.Length > 70
						  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (estado.Count() > 0)
			{
				Domicilio.SetAttribute("estado", estado[0].dato.ToString());
			}
			var pais = (from linea in listaEmisorDomicilio
						where linea.ToUpper().StartsWith("PAIS")
						select new Campo<string>(linea.Remove(0, 70))).ToList();
			Domicilio.SetAttribute("pais", pais[0].dato.ToString());
			var cp = (from linea in listaEmisorDomicilio
					  where linea.ToUpper().StartsWith("CODIGOPOSTAL")
					  && linea.Length > 70
					  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (cp.Count() > 0)
			{
				Domicilio.SetAttribute("codigoPostal", cp[0].dato.ToString());
			}
			return Domicilio;
		}

		/// <summary>
		/// Builds DomicilioFiscal, where only pais is required. When the range also holds
		/// ExpedidoEn lines, the earlier matching line supplies each value.
		/// </summary>
		private XmlElement crearNodoEmisorDomicilio(ref XmlDocument docXml, List<String> listaEmisorDomicilio)
		{
			XmlElement Domicilio = docXml.CreateElement("DomicilioFiscal");
			var calle = (from linea in listaEmisorDomicilio
						 where linea.ToUpper().StartsWith("CALLE")
						 && linea.Length > 70
						 select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (calle.Count() > 0)
			{
				Domicilio.SetAttribute("calle", calle[0].dato.ToString());
			}
			var noExterior = (from linea in listaEmisorDomicilio
							  where linea.ToUpper().StartsWith("NOEXTERIOR")
							  && linea.Length > 70
							  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (noExterior.Count() > 0)
			{
				Domicilio.SetAttribute("noExterior", noExterior[0].dato.ToString());
			}
			var noInterior = (from linea in listaEmisorDomicilio
							  where linea.ToUpper().StartsWith("NOINTERIOR")
							  && linea.Length > 70
							  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (noInterior.Count() > 0)
			{
				Domicilio.SetAttribute("noInterior", noInterior[0].dato.ToString());
			}
			var colonia = (from linea in listaEmisorDomicilio
						   where linea.ToUpper().StartsWith("COLONIA")
						   && linea.Length > 70
						   select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (colonia.Count() > 0)
			{
				Domicilio.SetAttribute("colonia", colonia[0].dato.ToString());
			}
			var localidad = (from linea in listaEmisorDomicilio
							 where linea.ToUpper().StartsWith("LOCALIDAD")
						&& linea.Length > 70
							 select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (localidad.Count() > 0)
			{
				Domicilio.SetAttribute("localidad", localidad[0].dato.ToString());
			}
			var municipio = (from linea in listaEmisorDomicilio
							 where linea.ToUpper().StartsWith("MUNICIPIO")
						&& linea.Length > 70
							 select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (municipio.Count() > 0)
			{
				Domicilio.SetAttribute("municipio", municipio[0].dato.ToString());
			}
			var estado = (from linea in listaEmisorDomicilio
						  where linea.ToUpper().StartsWith("ESTADO")
						  && linea.Length > 70
						  select new Campo<string>(linea.Remove(0, 70))).ToList();

			if (estado.Count() > 0)
			{
				Domicilio.SetAttribute("estado", estado[0].dato.ToString());
			}
			var pais = (from linea in listaEmisorDomicilio
						where linea.ToUpper().StartsWith("PAIS")
						select new Campo<string>(linea.Remove(0, 70))).ToList();
			Domicilio.SetAttribute("pais", pais[0].dato.ToString());
			var cp = (from linea in listaEmisorDomicilio
					  where linea.ToUpper().StartsWith("CODIGOPOSTAL")
					  && linea.Length > 70
					  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (cp.Count() > 0)
			{
				Domicilio.SetAttribute("codigoPostal", cp[0].dato.ToString());
			}
			return Domicilio;
		}

		/// <summary>
		/// Creates the root Comprobante from the header lines and adds it to the document, which
		/// must not have a root yet. Required fields are tipoDeComprobante, formaDePago, subTotal,
		/// total, metodoDePago and condicionesDePago. Optional fields fall back to defaults or are
		/// left out.
		/// </summary>
		private void crearNodoComprobante(ref XmlDocument doc, List<String> listaComprobante)
		{
			String DEFAULT_XMLNS = "http://www.facturadorelectronico.com/xsd/3-2";
			String DEFAULT_XSD = "http://www.facturadorelectronico.com/xsd/3-2/CFDI-V3_2-DOTNET.xsd";

			XmlElement comprobante = doc.CreateElement("Comprobante");
			comprobante.SetAttribute("xmlns", DEFAULT_XMLNS);
			comprobante.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance");
			// Places schemaLocation in the XML Schema instance namespace, pairing the namespace
			// with the xsd location separated by a space.
			comprobante.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", DEFAULT_XMLNS + " " + DEFAULT_XSD);
			comprobante.SetAttribute("version", "3.2");
			var serie = (from linea in listaComprobante
						 where linea.ToUpper().StartsWith("SERIE")
						 && linea.Length > 70
						 select new Campo<string>(linea.Remove(0, 70))).ToList();
			// A SERIE value in the file takes precedence over _serie.
			if (serie.Count > 0)
			{
				comprobante.SetAttribute("serie", serie[0].dato.ToString());
			}
			else {
				comprobante.SetAttribute("serie", _serie);
			}

			var tipoComprobante = (from linea in listaComprobante
								   where linea.ToUpper().StartsWith("TIPODECOMPROBANTE")
								   select new Campo<string>(linea.Remove(0, 70))).ToList();
			// The voucher type is written in lowercase.
			comprobante.SetAttribute("tipoDeComprobante", tipoComprobante[0].dato.ToLower().ToString());

			var fecha = (from linea in listaComprobante
						 where linea.ToUpper().StartsWith("FECHA")
						 && linea.Length > 70
						 select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (fecha.Count() > 0)
			{
				string fechaConvertida = convertirFormato8601(fecha[0].dato.ToString());
				comprobante.SetAttribute("fecha", fechaConvertida);
			}
			else {
				// Without a FECHA value, the current UTC time is used in the same
				// yyyy-MM-ddTHH:mm:ss shape that convertirFormato8601 produces.
				comprobante.SetAttribute("fecha", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss").ToString());
			}
			var formaPago = (from linea in listaComprobante
							 where linea.ToUpper().StartsWith("FORMADEPAGO")
							 select new Campo<string>(linea.Remove(0, 70))).ToList();
			comprobante.SetAttribute("formaDePago", formaPago[0].dato.ToString());
			var subTotal = (from linea in listaComprobante
							where linea.ToUpper().StartsWith("SUBTOTAL")
							select new Campo<string>(linea.Remove(0, 70))).ToList();
			comprobante.SetAttribute("subTotal", subTotal[0].dato.ToString());
			// TOTAL is a prefix test, so the first header line starting with TOTAL supplies the
			// total.
			var total = (from linea in listaComprobante
						 where linea.ToUpper().StartsWith("TOTAL")
						 select new Campo<string>(linea.Remove(0, 70))).ToList();
			comprobante.SetAttribute("total", total[0].dato.ToString());
			var metodoDePago = (from linea in listaComprobante
								where linea.ToUpper().StartsWith("METODODEPAGO")
								select new Campo<string>(linea.Remove(0, 70))).ToList();
			comprobante.SetAttribute("metodoDePago", metodoDePago[0].dato.ToString());
			// A payment method mentioning credit, debit, transfer or check, in any case, also gets
			// NumCtaPago set to No Identificado.
			if ((metodoDePago[0].dato.ToUpper().Contains("CREDITO"))
				|| (metodoDePago[0].dato.ToUpper().Contains("DEBITO"))
				|| (metodoDePago[0].dato.ToUpper().Contains("TRANSFERENCIA"))
				|| (metodoDePago[0].dato.ToUpper().Contains("CHEQUE")))
				comprobante.SetAttribute("NumCtaPago", "No Identificado");
			var moneda = (from linea in listaComprobante
						  where linea.ToUpper().StartsWith("MONEDA")
						  && linea.Length > 70
						  select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (moneda.Count > 0)
			{
				comprobante.SetAttribute("moneda", moneda[0].dato.ToString());
			}
			else {
				// Without a MONEDA value, the currency defaults to Pesos.
				comprobante.SetAttribute("moneda", "Pesos");
			}
			var tipoDeCambio = (from linea in listaComprobante
								where linea.ToUpper().StartsWith("TIPODECAMBIO")
								&& linea.Length > 70
								select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (tipoDeCambio.Count() > 0)
			{
				comprobante.SetAttribute("tipoDeCambio", tipoDeCambio[0].dato.ToLower().ToString());
			}
			else {
				// Without a TIPODECAMBIO value, the exchange rate defaults to 1.00.
				comprobante.SetAttribute("tipoDeCambio", "1.00");
			}

			var condicionesDePago = (from linea in listaComprobante
									 where linea.ToUpper().StartsWith("CONDICIONESDEPAGO")
									 select new Campo<string>(linea.Remove(0, 70))).ToList();

			comprobante.SetAttribute("condicionesDePago", condicionesDePago[0].dato.ToString());
			var noComprobante = (from linea in listaComprobante
								 where linea.ToUpper().StartsWith("FOLIOINTERNO")
								 && linea.Length > 70
								 select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (noComprobante.Count() > 0)
			{
				comprobante.SetAttribute("noComprobante", noComprobante[0].dato.ToString());
			}
			// Collects customer number, order number and buyer name into one informacionExtra
			// attribute. The attribute is set only if at least one of them is present.
			StringBuilder informacionExtra = new StringBuilder();
			var numeroCliente = (from linea in listaComprobante
								 where linea.ToUpper().StartsWith("NUMEROCLIENTE")
								 && linea.Length > 70
								 select new Campo<string>(linea.Remove(0, 70))).ToList();

			var numeroPedido = (from linea in listaComprobante
								where linea.ToUpper().StartsWith("NUMEROPEDIDO")
								&& linea.Length > 70
								select new Campo<string>(linea.Remove(0, 70))).ToList();
			var nombreComprador = (from linea in listaComprobante
								   where linea.ToUpper().StartsWith("NOMBRECOMPRADOR")
								   && linea.Length > 70
								   select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (numeroCliente.Count > 0)
				informacionExtra.Append("Número Cliente: " + numeroCliente[0].dato.ToString()).Append(@"\r\n");
			if (numeroPedido.Count > 0)
				informacionExtra.Append("Número Pedido: " + numeroPedido[0].dato.ToString()).Append(@"\r\n");
			if (nombreComprador.Count > 0)
				informacionExtra.Append("Nombre Comprador: " + nombreComprador[0].dato.ToString()).Append(@"\r\n");
			if (informacionExtra.Length > 0)
				comprobante.SetAttribute("informacionExtra", informacionExtra.ToString());

			// Every CUENTASEMAILENVIO line with a value counts, not just the first. The values are
			// joined with ';' into correoReceptor, and enviarCorreo is set to true.
			var enviarCorreo = (from linea in listaComprobante
								where linea.ToUpper().StartsWith("CUENTASEMAILENVIO")
								&& linea.Length > 70
								select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (enviarCorreo.Count > 0)
			{
				var EmailEmisor = new StringBuilder();
				foreach (var nodo in enviarCorreo)
				{
					EmailEmisor.Append(nodo.dato.ToString()).Append(";");
				}
				// For values A and B, the builder holds "A;B;". A leading ';' is removed only when
				// the first value itself starts with one, and the trailing ';' is removed below,
				// which leaves "A;B".
				if (EmailEmisor.ToString().StartsWith(";"))
				{
					//Elimina el Primer Campo si existe el ";"
					EmailEmisor.Remove(0, 1);
				}
				if (EmailEmisor.ToString().EndsWith(";"))
				{
					//Elimina el ultimo Campo si existe el ";"
					string myString = EmailEmisor.ToString();

					if (myString.Length > 0)
					{
						string substring = myString.Substring(0, myString.Length - 1);
						// Length is cleared before Capacity is lowered, because a Capacity below
						// the current Length throws.
						EmailEmisor.Length = 0;
						EmailEmisor.Capacity = 0;
						EmailEmisor.Append(substring);
					}
				}

				comprobante.SetAttribute("correoReceptor", EmailEmisor.ToString());
				comprobante.SetAttribute("enviarCorreo", "true");
			}
			var tipoCFD = (from linea in listaComprobante
						   where linea.ToUpper().StartsWith("TIPODECFD")
						   && linea.Length > 70
						   select new Campo<string>(linea.Remove(0, 70))).ToList();
			if (tipoCFD.Count > 0)
			{
				// A value containing factura is kept in lowercase. Any other value becomes
				// credito, and with no line at all the type is factura.
				if (tipoCFD[0].dato.ToLower().ToString().Contains("factura"))
					comprobante.SetAttribute("tipoCFD", tipoCFD[0].dato.ToLower().ToString());
				else {
					comprobante.SetAttribute("tipoCFD", "credito");
				}
			}
			else {
				comprobante.SetAttribute("tipoCFD", "factura");
			}
			// Added to the document itself, so Comprobante becomes the root element after the
			// declaration.
			doc.AppendChild(comprobante);
		}

		/// <summary>
		/// Parses with the en-GB culture, so a numeric date is read day first, as in dd/MM/yyyy.
		/// Writes the sortable pattern yyyy-MM-ddTHH:mm:ss with no offset. Text that cannot be
		/// parsed throws FormatException.
		/// </summary>
		private string convertirFormato8601(string fecha)
		{
			var culture = new System.Globalization.CultureInfo("en-GB", false);
			return DateTime.Parse(fecha, culture).ToString("s");
		}

		/// <summary>
		/// Reads the whole file as UTF-8 into a list, one entry per line with line endings removed.
		/// A missing file makes the StreamReader constructor throw.
		/// </summary>
		private List<String> StreamtoList(String archivo)
		{
			var streamReader = new StreamReader(archivo, Encoding.UTF8);
			var ListaRecibida = new List<String>();
			var line=String.Empty;

			while ((line = streamReader.ReadLine()) != null)
			{
				ListaRecibida.Add(line);
			}
			streamReader.Close();
			streamReader.Dispose();
			return ListaRecibida;
		}

		/// <summary>
		/// Each value indexes the marker array in obtenerLinea by position. Reordering or inserting
		/// a member here without the same change there maps a section to the wrong marker.
		/// </summary>
		public enum Grupos { INICIO, FIN, COMPROBANTE, EMISOR, REGIMENES, EXPEDIDOEN, RECEPTOR, CONCEPTOS, IMPUESTOS, IMPUESTOSRETENIDOS, IMPUESTOSTRASLADOS, TOTALES };

		/// <summary>
		/// Returns the lines after an exact start marker, up to but not including the first line
		/// containing the end marker. For example, with [/INICIO, Serie line, /Comprobante/Emisor,
		/// RFC line] and INICIO to EMISOR: /INICIO turns copying on, the Serie line is copied, and
		/// /Comprobante/Emisor stops the loop. The result is [Serie line].
		/// </summary>
		private List<String> obtenerLinea(List<String> txtCompleto, Grupos lineaInicio, Grupos lineaFinal)
		{
			String[] grupos = new String[] { "/INICIO",
      "/FIN",
      "/Comprobante",
      "/Comprobante/Emisor",
			"/Comprobante/Emisor/Regimenes",
			"/Comprobante/Emisor/ExpedidoEn",
      "/Comprobante/Receptor",
      "/Comprobante/Conceptos",
			"/Comprobante/Impuestos",
			"/Comprobante/Impuestos/Retenciones",
			"/Comprobante/Impuestos/Traslados",
			"/Comprobante/totales"

    };
			String inicio = grupos[(int)lineaInicio];
			String final = grupos[(int)lineaFinal];
			var lineasGrupos = new List<String>();
			bool copiar = false;
			foreach (var linea in txtCompleto)
			{
				// The start line is never copied, because copiar is set only after this check. A
				// line equal to the end marker is never copied either.
				if (copiar && linea != final)
				{
					lineasGrupos.Add(linea);
				}
				// The start match is exact and case-sensitive, so a marker written in other letter
				// case is not found and nothing is copied.
				if (linea == inicio)
				{
					copiar = true;
				}
				// This is a substring test that runs whether or not copying has begun. An end
				// marker appearing before the start gives an empty list, and a line such as
				// /Comprobante/Emisor/ExpedidoEn would stop a range that ends at
				// /Comprobante/Emisor. Without any end marker, copying runs to the end of the
				// list.
				if ((linea.Contains(final)))
				{
					break;
				}
			}
			return lineasGrupos;
		}

	}
}
