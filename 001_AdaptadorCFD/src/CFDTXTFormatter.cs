/*
 * Turns a pipe-delimited text invoice into a ComprobanteDotnetXML through the IFormatter
 * interface. Deserialize reads the whole stream and cuts it into keyword sections with
 * ParsearCadena. It checks every section with ValidarDatos and only then fills the object with the
 * Deserializar methods. Sections are found by position, not by keyword: emisor at index 0,
 * receptor at 1, comprobante at 2, an optional expedido-en section at 3, and every later section
 * is read as a concept. Validation gathers all messages and throws one CFDTXTException, while the
 * Deserializar methods mostly leave a field unset when its text does not convert.
 */
using System;
using System.Runtime.Serialization;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Serialization;
using System.Globalization;
using System.Xml.Schema;

namespace AdaptadorCFD
{
    public class CFDTXTFormatter : IFormatter
    {
        private SerializationBinder binder;
        private StreamingContext context;
        private ISurrogateSelector surrogateSelector;
        /// <summary>
        /// Sections built by the latest Deserialize call, in the order they appear in the text.
        /// Each call starts a new list, so nothing from an earlier call is kept.
        /// </summary>
        private List<string> lineas;
        /// <summary>
        /// Upper case only: three or four letters or ampersands, then six digits, then three
        /// letters, digits or ampersands. For example, ABC010203XY1 matches, while abc010203xy1
        /// (lower case) and ABC01020XY1 (five digits) do not.
        /// </summary>
        private const string EXPRESION_RFC_CFDI = @"^([A-Z\&]{3,4})\d{6}([A-Z\d\&]{3})$";

        public SerializationBinder Binder
        {
            get { return this.binder; }
            set { this.binder = value; }
        }

        public StreamingContext Context
        {
            get { return this.context; }
            set { this.context = value; }
        }

        /// <summary>
        /// Validation covers the whole text before any field is copied. A text with errors throws
        /// CFDTXTException and returns no partly filled invoice.
        /// </summary>
        public System.Object Deserialize(System.IO.StreamReader datos)
        {
            // Created here and filled in place. The Deserializar methods write straight into its
            // Emisor, Receptor, Impuestos and their nested objects, so those are expected to exist
            // on a new instance.
            ComprobanteDotnetXML comprobante = new ComprobanteDotnetXML();
            string datosLeidos;
            int comienzoConceptos = 0;
            // Reset on each call. ParsearCadena fills it, and ValidarDatos and every Deserializar
            // method then index into it by position.
            lineas = new List<string>();

            // The whole text is read at once because sections are found by splitting on pipes, not
            // by reading line by line.
            datosLeidos = datos.ReadToEnd();

            this.ParsearCadena(datosLeidos, ref lineas);

            this.ValidarDatos(lineas);
            // Optional trailing fields of the invoice section may be left out: they are read as empty.
            while (lineas[2].Split('|').Length < (int)EnumComprobanteTXT.FechaAutorizacion + 2)
                lineas[2] += "|";

            // The comprobante section is read before the emisor section because
            // DeserializarDatosEmisor looks at comprobante.Version to decide whether to set the
            // tax regime.
            DeserializarDatosComprobante(comprobante, lineas[2]);
            DeserializarDatosEmisor(comprobante, lineas[0]);
            // lineas[3] is always passed, even when it is the first concept. In that case
            // DeserializarDatosExpedidoEn clears ExpedidoEn instead of filling it. ValidarDatos
            // has already made sure the list has more than three sections.
            DeserializarDatosExpedidoEn(comprobante, lineas[3]);
            DeserializarDatosReceptor(comprobante, lineas[1]);

            // Same rule as in ValidarDatos, so the concepts read here are the ones that were
            // validated. With an expedido-en section the concepts start at index 4, otherwise at
            // index 3.
            if (lineas[3].ToUpper().Contains("EXPEDIDOEN"))
                comienzoConceptos = 4;
            else
                comienzoConceptos = 3;
            // Passed by ref and advanced to lineas.Count by the call. Its value is not read again
            // here.
            DeserializarDatosConceptos(comprobante, lineas, ref comienzoConceptos);

            return comprobante;
        }

        /// <summary>
        /// Splits on every pipe and starts a new section at each keyword token. Every token is
        /// trimmed, so a keyword that begins a new line is still found; a keyword must then match
        /// exactly and in upper case. Other tokens are appended with a trailing pipe, e.g.
        /// "EMISOR|ABC010203XY1|" becomes "|EMISOR|ABC010203XY1|".
        /// </summary>
        private void ParsearCadena(string datos, ref List<string> lineas)
        {
            // Newlines are not separators. Because each token is trimmed later, a line break next
            // to a pipe disappears, and a keyword that starts a new line still becomes its own
            // token.
            string[] datosSeparados = datos.Split('|');
            string nuevaLinea = string.Empty;

            // Text before the first keyword becomes a section of its own and is stored at index 0,
            // which pushes the emisor section to index 1. The only exception is a single empty
            // token.
            foreach (var cadena in datosSeparados.Select(d => d.Trim()))
            {
                if (cadena.Equals("EMISOR"))
                {
                    // A section is stored only if it holds more than a bare pipe. The bare pipe
                    // appears when the text starts with "|": the first token is empty and leaves
                    // "|", and the keyword discards it. For example, "|EMISOR|X|" splits into "",
                    // "EMISOR", "X", "" and yields the one section "|EMISOR|X||".
                    if (!nuevaLinea.Equals(string.Empty) && !nuevaLinea.Equals("|"))
                        lineas.Add(nuevaLinea);
                    nuevaLinea = "|EMISOR|";
                }
                else if (cadena.Equals("RECEPTOR"))
                {
                    if (!nuevaLinea.Equals(string.Empty) && !nuevaLinea.Equals("|"))
                        lineas.Add(nuevaLinea);
                    nuevaLinea = "|RECEPTOR|";
                }
                else if (cadena.Equals("COMPROBANTE"))
                {
                    if (!nuevaLinea.Equals(string.Empty) && !nuevaLinea.Equals("|"))
                        lineas.Add(nuevaLinea);
                    nuevaLinea = "|COMPROBANTE|";
                }
                else if (cadena.Equals("EXPEDIDOEN"))
                {
                    if (!nuevaLinea.Equals(string.Empty) && !nuevaLinea.Equals("|"))
                        lineas.Add(nuevaLinea);
                    nuevaLinea = "|EXPEDIDOEN|";
                }
                else if (cadena.Equals("CONCEPTO"))
                {
                    if (!nuevaLinea.Equals(string.Empty) && !nuevaLinea.Equals("|"))
                        lineas.Add(nuevaLinea);
                    nuevaLinea = "|CONCEPTO|";
                }
                else
                    nuevaLinea += cadena + "|";
            }
            // Closes the last section, which no later keyword ends.
            if (!nuevaLinea.Equals(string.Empty) && !nuevaLinea.Equals("|"))
                lineas.Add(nuevaLinea);
        }

        /// <summary>
        /// Validacion de los datos que vienen dentro del archivo
        /// </summary>
        /// <param name="datos">Datos dentro del archivo separaados por salto de linea</param>
        private void ValidarDatos(List<string> lineas)
        {
            // Every check appends to this list instead of throwing, so one exception at the end
            // reports all problems found in every section.
            List<string> errores = new List<string>();
            int comienzoConceptos = 0;

            //validar comprobante siempre es el renglon 2
            if (lineas.Count > 2 && lineas[2].Contains("COMPROBANTE"))
                ValidarDatosComprobante(lineas[2], ref errores);
            else
                errores.Add("El renglon del Comprobante no se encuentra en el comprobante");


            //validar emisor siempre es el renglon 0
            if (lineas.Count > 0 && lineas[0].Contains("EMISOR"))
                ValidarDatosEmisor(lineas[0], lineas.Count > 2 && (lineas[2].Split('|')[2] == "3.2" || lineas[2].Split('|')[2] == "2.2"), ref errores);
            else
                errores.Add("El renglon del Emisor no se encuentra en el comprobante");


            //validar receptor siempre es el renglon 1
            if (lineas.Count > 1 && lineas[1].Contains("RECEPTOR"))
                ValidarDatosReceptor(lineas[1], ref errores);
            else
                errores.Add("El renglon del Receptor no se encuentra en el comprobante");


            // A fourth section must exist. It is either the expedido-en section or the first
            // concept, so a text with only emisor, receptor and comprobante is rejected here.
            if (lineas.Count > 3)
            {
                // ParsearCadena already writes keywords in upper case, so the upper-casing here
                // does not change the outcome. The test only looks for the keyword text somewhere
                // in the section.
                if (lineas[3].ToUpper().Contains("EXPEDIDOEN"))
                {
                    this.ValidarDatosExpedidoEn(lineas[3], ref errores);
                    // Concepts then start after the expedido-en section. The same index is
                    // computed again in Deserialize, and both must agree.
                    comienzoConceptos = 4;
                }
                else
                    comienzoConceptos = 3;

                // Every section from the start index to the end of the list is checked as a
                // concept, whatever keyword it begins with.
                this.ValidarDatosConceptos(lineas, ref comienzoConceptos, ref errores);
            }
            else
                errores.Add("Debe existir al menos un concepto");

            // Thrown only after all sections are checked. Callers get the full message list from
            // Errores.
            if (errores.Count() > 0)
                throw new CFDTXTException(errores);
        }

        /// <summary>
        /// Valida las lineas que corresponden al comprobante
        /// </summary>
        /// <param name="linea">Linea que contiene la informacion del comprobante</param>
        /// <returns>True - No habi errores en los datos
        ///          False - Hubo validaciones
        /// </returns>
        private void ValidarDatosComprobante(string linea, ref List<string> errores)
        {
            string[] datos;

            // A section of exactly 20 pieces gets two empty fields appended, giving 22, so the
            // later lookups read empty strings instead of running past the end. Other lengths are
            // left as they are. Only the local copy changes, not the entry in the list.
            if (linea.Split('|').Length == 20) 
                linea += "||";

            datos = linea.Split('|');

            // Drops the empty piece before the leading pipe. After this, index 0 is the keyword,
            // and the EnumComprobanteTXT values index the shifted array.
            if (datos[0].Equals(string.Empty))
                datos = datos.Skip(1).ToArray();

            EnumComprobanteTXT enumComprobanteTxt = EnumComprobanteTXT.Version;

            //checar la version del comprobante
            if (datos[(int)enumComprobanteTxt].Equals(string.Empty))
                errores.Add("No existe una version del comprobante");
            else if (datos[(int)enumComprobanteTxt].Length > 5)
                errores.Add("La version del comprobante tiene una longitud mayor a la establecida (5 caracteres)");
            else
            {
                double version;
                // Parsed with the invariant culture, so the decimal separator is a period whatever
                // the machine's culture is. For example, 3.2 passes. The value must also be
                // non-empty and at most five characters long.
                if (!double.TryParse(datos[(int)enumComprobanteTxt], NumberStyles.Number, CultureInfo.InvariantCulture, out version))
                    errores.Add("La version del comprobante no tiene el formato correcto");
            }


            //checar la fecha
            enumComprobanteTxt = EnumComprobanteTXT.Fecha;
            // An empty date is allowed. A non-empty date must parse under the es-MX culture, the
            // same culture DeserializarDatosComprobante uses.
            if (!datos[(int)enumComprobanteTxt].Equals(string.Empty))
            {
                try
                {
                    DateTime fecha = DateTime.Parse(datos[(int)enumComprobanteTxt], CultureInfo.GetCultureInfo("es-MX"));
                }
                catch (Exception)
                {
                    errores.Add("La fecha del comprobante no tiene el formato correcto");
                }
            }
            

            //checar la forma de pago
            enumComprobanteTxt = EnumComprobanteTXT.FormaDePago;
            // The payment form is required and may be at most 50 characters long. Its content is
            // not checked further.
            if (datos[(int)enumComprobanteTxt].Equals(string.Empty))
                errores.Add("El comprobante no tiene forma de pago");
            else if (datos[(int)enumComprobanteTxt].Length > 50)
                errores.Add("La forma de pago del comprobante tiene una longitud mayor a la establecida (50 caracteres)");


            //checar la moneda del comprobante
            enumComprobanteTxt = EnumComprobanteTXT.Moneda;

            // The currency is required and may be at most 20 characters long. "$" is accepted here
            // and rewritten during deserialization.
            if (datos[(int)enumComprobanteTxt].Equals(string.Empty))
                errores.Add("El comprobante no tiene moneda");
            else if (datos[(int)enumComprobanteTxt].Length > 20)
                errores.Add("La moneda del comprobante tiene una longitud mayor a la establecida (20 caracteres)");


            //checar el porcentaje del IVA
            enumComprobanteTxt = EnumComprobanteTXT.PorcentajeIVA;
            // Only presence is checked. The percentage is never parsed, here or when it is copied.
            if (datos[(int)enumComprobanteTxt].Equals(string.Empty))
                errores.Add("El comprobante no tiene porcentaje del IVA");


            //checar el subtotal del comprobante
            try
            {
                enumComprobanteTxt = EnumComprobanteTXT.Subtotal;
                // Convert.ToDecimal uses the current thread culture here, unlike the es-MX parse
                // of the exchange rate. An empty subtotal fails to convert and is reported.
                Convert.ToDecimal(datos[(int)enumComprobanteTxt]);
            }
            catch (Exception)
            {
                errores.Add("El subtotal del comprobante no esta en el formato correcto");
            }


            //checar el campo EnviarCorreo
            bool enviarCorreo = false;
            enumComprobanteTxt = EnumComprobanteTXT.EnviarCorreo;
            // The field is required and must convert to a boolean, such as True or false. Its
            // value decides below whether the receiver's mail is required.
            if (datos[(int)enumComprobanteTxt].Equals(string.Empty))
                errores.Add("El comprobante no tiene el campo EnviarCorreo");
            else
            {
                try
                {
                    enviarCorreo = Convert.ToBoolean(datos[(int)enumComprobanteTxt]);
                }
                catch (Exception)
                {
                    errores.Add("El campo 'EnviarCorreo' del comprobante no esta en el formato correcto");
                }
            }


            // checar el correo del receptor
            try
            {
                enumComprobanteTxt = EnumComprobanteTXT.CorreoReceptor;
                // The mail is required only when EnviarCorreo converted to true. The catch covers
                // a section too short to hold the field, which counts as a missing mail only in
                // that same case.
                if (datos[(int)enumComprobanteTxt].Equals(string.Empty) && enviarCorreo)
                    errores.Add("El comprobante no contiene el correo del receptor");
            }
            catch (Exception)
            {
                if (enviarCorreo)
                    errores.Add("El comprobante no contiene el correo del receptor");
            }


            //Checar el tipo de cambio
            enumComprobanteTxt = EnumComprobanteTXT.TipoDeCambio;
            // The exchange rate is required and must be a decimal under the es-MX culture.
            if (datos[(int)enumComprobanteTxt].Equals(string.Empty))
                errores.Add("El comprobante no tiene tipo de cambio");
            else
            {
                try
                {
                    Convert.ToDecimal(datos[(int)enumComprobanteTxt], CultureInfo.GetCultureInfo("es-MX"));
                }
                catch (Exception)
                {
                    errores.Add("El tipo de cambio del comprobante no esta en el formato correcto");
                }
            }


            //checar el tipo de comprobante
            enumComprobanteTxt = EnumComprobanteTXT.TipoDeComprobante;
            // Only presence is checked. DeserializarDatosComprobante recognises three values and
            // ignores any others.
            if (datos[(int)enumComprobanteTxt].Equals(string.Empty))
                errores.Add("El comprobante no contiene tipo de comprobante");


            //checar el total del comprobante
            try
            {
                enumComprobanteTxt = EnumComprobanteTXT.Total;
                // Must convert under the current culture. DeserializarDatosComprobante repeats
                // this conversion and throws if it fails.
                Convert.ToDecimal(datos[(int)enumComprobanteTxt]);
            }
            catch (Exception)
            {
                errores.Add("El total del comprobante no esta en el formato correcto");
            }
        }

        /// <summary>
        /// Deserializa la info del comprobante
        /// </summary>
        /// <param name="comprobante">El objeto comprobante</param>
        /// <param name="linea">La linea que contiene la info del comprobante</param>
        private void DeserializarDatosComprobante(ComprobanteDotnetXML comprobante, string linea)
        {
            string[] datos = linea.Split('|');

            // Same shift as in ValidarDatosComprobante, so the EnumComprobanteTXT values point at
            // the same fields in both methods.
            if (datos[0].Equals(string.Empty))
                datos = datos.Skip(1).ToArray();
              
            comprobante.Version = datos[(int)EnumComprobanteTXT.Version];
            // Optional text fields below become null when empty, not an empty string. Version is
            // copied as it is.
            comprobante.Serie = string.IsNullOrEmpty(datos[(int)EnumComprobanteTXT.Serie]) ? null : datos[(int)EnumComprobanteTXT.Serie];

            try
            {
                // A date that fails to parse is skipped, and Fecha keeps whatever value it already
                // had. The subtotal below is handled the same way.
                comprobante.Fecha = DateTime.Parse(datos[(int)EnumComprobanteTXT.Fecha], CultureInfo.GetCultureInfo("es-MX"));
            }
            catch (Exception)
            {                
             
            }
            comprobante.FormaDePago = datos[(int)EnumComprobanteTXT.FormaDePago];
            comprobante.MetodoDePago = string.IsNullOrEmpty(datos[(int)EnumComprobanteTXT.MetodoDePago]) ? null : datos[(int)EnumComprobanteTXT.MetodoDePago];
            comprobante.NumeroCuentaPago = string.IsNullOrEmpty(datos[(int)EnumComprobanteTXT.NumeroCuentaPago]) ? null : datos[(int)EnumComprobanteTXT.NumeroCuentaPago];
            // A "$" currency is stored as PESOS, any other non-empty value is stored as written,
            // and an empty value becomes null.
            comprobante.Moneda = string.IsNullOrEmpty(datos[(int)EnumComprobanteTXT.Moneda]) ? null : datos[(int)EnumComprobanteTXT.Moneda] == "$" ? "PESOS" : datos[(int)EnumComprobanteTXT.Moneda];
            comprobante.NoComprobante = string.IsNullOrEmpty(datos[(int)EnumComprobanteTXT.NoComprobante]) ? null : datos[(int)EnumComprobanteTXT.NoComprobante];
            comprobante.Observaciones = string.IsNullOrEmpty(datos[(int)EnumComprobanteTXT.Observaciones]) ? null : datos[(int)EnumComprobanteTXT.Observaciones];
            // Copied as text, even when empty, since validation only required it to be present.
            comprobante.PorcentajeIVA = datos[(int)EnumComprobanteTXT.PorcentajeIVA];
            
            try
            {
                comprobante.SubTotal = Convert.ToDecimal(datos[(int)EnumComprobanteTXT.Subtotal]);
            }
            catch (Exception)
            {
            }
            comprobante.CondicionesDePago = string.IsNullOrEmpty(datos[(int)EnumComprobanteTXT.CondicionesPago]) ? null : datos[(int)EnumComprobanteTXT.CondicionesPago];
            comprobante.InformacionExtra = datos[(int)EnumComprobanteTXT.InformacionExtra]; 
            // Empty reads as false. Any other text goes through the same boolean conversion that
            // ValidarDatosComprobante already checked.
            comprobante.EnviarCorreo = !datos[(int)EnumComprobanteTXT.EnviarCorreo].Equals(string.Empty) && Convert.ToBoolean(datos[(int)EnumComprobanteTXT.EnviarCorreo]); 

            try
            {
                // If the index lies past the end of the section, CorreoReceptor is left unset
                // instead of the call failing.
                comprobante.CorreoReceptor = datos[(int)EnumComprobanteTXT.CorreoReceptor];
            }
            catch (Exception)
            {
            }

            //Intentar Saber Tipo de Comprobante
            try {
                // Matched without regard to case. An unknown value, or a field past the end of the
                // section, leaves TipoCFD unchanged.
                switch (datos[(int)EnumComprobanteTXT.TipoCFD].ToUpper()) {
                    case "FACTURA":
                        comprobante.TipoCFD = ComprobanteTipoCFD.factura;
                        break;
                    case "CREDITO":
                        comprobante.TipoCFD = ComprobanteTipoCFD.credito;
                        break;
                    case "HONORARIOS":
                        comprobante.TipoCFD = ComprobanteTipoCFD.honorarios;
                        break;
                    case "DONATIVO":
                        comprobante.TipoCFD = ComprobanteTipoCFD.donativo;
                        break;
                }
            } catch {
            }
            comprobante.TipoDeCambio = datos[(int)EnumComprobanteTXT.TipoDeCambio];
            // Only ingreso, egreso and traslado are recognised, in any case. Other text leaves
            // TipoDeComprobante as it was.
            if (datos[(int)EnumComprobanteTXT.TipoDeComprobante].ToUpper().Equals("INGRESO"))
            {
                comprobante.TipoDeComprobante = TipoDeComprobante.ingreso;
            }
            else if (datos[(int)EnumComprobanteTXT.TipoDeComprobante].ToUpper().Equals("EGRESO"))
            {
                comprobante.TipoDeComprobante = TipoDeComprobante.egreso;
            }
            else if (datos[(int)EnumComprobanteTXT.TipoDeComprobante].ToUpper().Equals("TRASLADO"))
            {
                comprobante.TipoDeComprobante = TipoDeComprobante.traslado;
            }

            try
            {
                // Unlike the other conversions in this method, a bad total stops deserialization,
                // and it does so with a plain Exception rather than CFDTXTException.
                comprobante.Total = Convert.ToDecimal(datos[(int)EnumComprobanteTXT.Total]);
            }
            catch (Exception)
            {
                throw new Exception("El total del comprobante no esta en el formato correcto");
            }

            // A DONATIVO type adds a donatarias complement made from the authorization number and
            // date. The donatarias fields are padded by Deserialize, so they read as empty strings
            // when left out.
            if (datos[(int)EnumComprobanteTXT.TipoCFD].ToUpper().Equals("DONATIVO")) {
                var comDonativo = new ComplementoDonatarias();
                comDonativo.NoAutorizacion = datos[(int)EnumComprobanteTXT.NoAutorizacion];
                comDonativo.FechaAutorizacion = datos[(int)EnumComprobanteTXT.FechaAutorizacion];
                comprobante.Donatarias = comDonativo; 
            }
        }

        /// <summary>
        /// Valida que los datos que estan en la linea que contiene los datos del emisor sean los correctos
        /// </summary>
        /// <param name="linea">Linea que contiene los datos del Emisor</param>
        /// <returns>True - No hubo errores en la validacion de los datos
        ///          False - Hubo errores en la validacion
        /// </returns>
        private void ValidarDatosEmisor(string linea, bool validarRegimen, ref List<string> errores)
        {
            // Unlike the comprobante section, this array keeps the empty first piece, so the
            // EnumEmisor values index the raw split.
            string[] datos = linea.Split('|');

            //checar el RFC del emisor
            if (datos[(int)EnumEmisor.RFC].Equals(string.Empty))
                errores.Add("El RFC del emisor no existe");
            else if (datos[(int)EnumEmisor.RFC].Length > 50)
                errores.Add("El RFC del emisor tiene una longitud mayor a la establecida (50 caracteres)");
            else if (!Regex.IsMatch(datos[(int)EnumEmisor.RFC], EXPRESION_RFC_CFDI))
                errores.Add("El RFC del emisor esta incorrecto");

            // validarRegimen is true when the comprobante section's first field is 3.2 or 2.2. The
            // length test short-circuits, so a section of fewer than four pieces reports the
            // missing regime instead of failing on the lookup.
            if (validarRegimen && (datos.Length < 4 || string.IsNullOrEmpty(datos[(int)EnumEmisor.RegimenFiscal])))
                errores.Add("El Regimen Fiscal el emisor no ha sido indicado.");
        }

        /// <summary>
        /// Deserializa la esta línea en un nuevo { RegimenProveedor }
        /// </summary>
        /// <param name="datos"></param>
        /// <returns></returns>
        private void DeserializarDatosEmisor(ComprobanteDotnetXML comprobante, string linea)
        {
            // Split without shifting, matching the indexing used in ValidarDatosEmisor.
            string[] datos = linea.Split('|');

            comprobante.Emisor.RFC = datos[(int)EnumEmisor.RFC];

            // The regime is set only for version 3.2 and only when the section has at least three
            // pieces. Otherwise Regimen keeps its existing value.
            if (comprobante.Version == "3.2" && datos.Length >= 3) {
                // The regime text becomes a one-element array.
                comprobante.Emisor.Regimen = new RegimenFiscal[1] { new RegimenFiscal(datos[(int)EnumEmisor.RegimenFiscal]) };  
            }

            // No address fields are read from the emisor section, and DomicilioFiscal is cleared.
            comprobante.Emisor.DomicilioFiscal = null;
        }


        /// <summary>
        /// Valida que los datos que estan en la linea que contiene los datos del Expedido en sean los correctos
        /// </summary>
        /// <param name="linea">Linea que contiene los datos del Expedido en</param>
        /// <returns>True - No hubo errores en la validacion de los datos
        ///          False - Hubo errores en la validacion
        /// </returns>
        private void ValidarDatosExpedidoEn(string linea, ref List<string> errores)
        {
            string[] datos = linea.Split('|');
            // The keyword test here is case-sensitive. ValidarDatos calls this method only after
            // its own upper-cased test, and ParsearCadena writes the keyword in upper case, so the
            // two tests agree.
            if (!linea.Contains("EXPEDIDOEN"))
                return;

            // The store number is the only field required in this section. All other expedido-en
            // fields may be empty.
            EnumExpedidoEn enumExpedido = EnumExpedidoEn.NoTienda;
            //checar el numero de tienda
            if (datos[(int)enumExpedido].Equals(string.Empty))
                errores.Add("No se encuentra el numero de tienda");

        }

        /// <summary>
        /// Deserializa la esta línea en un nuevo { ExpedidoEn }
        /// </summary>
        /// <param name="datos"></param>
        /// <returns></returns>
        private void DeserializarDatosExpedidoEn(ComprobanteDotnetXML comprobante, string linea)
        {           
            string[] datos = linea.Split('|');

            // Any other section at index 3, such as the first concept, sets ExpedidoEn to null.
            if (!linea.Contains("EXPEDIDOEN"))
            {
                comprobante.Emisor.ExpedidoEn = null;
                return;
            }
             // Fills the ExpedidoEn object already present on the emisor. Each empty field becomes
             // null.
             comprobante.Emisor.ExpedidoEn.Calle = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.Calle]) ? null : datos[(int)EnumExpedidoEn.Calle];
             comprobante.Emisor.ExpedidoEn.CodigoPostal = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.CodigoPostal]) ? null : datos[(int)EnumExpedidoEn.CodigoPostal];
             comprobante.Emisor.ExpedidoEn.Colonia = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.Colonia]) ? null : datos[(int)EnumExpedidoEn.Colonia];
             comprobante.Emisor.ExpedidoEn.Estado = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.Estado]) ? null : datos[(int)EnumExpedidoEn.Estado];
             comprobante.Emisor.ExpedidoEn.Localidad = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.Localidad]) ? null : datos[(int)EnumExpedidoEn.Localidad];
             comprobante.Emisor.ExpedidoEn.Municipio = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.Municipio]) ? null : datos[(int)EnumExpedidoEn.Municipio];
             comprobante.Emisor.ExpedidoEn.NoExterior = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.NoExterior]) ? null : datos[(int)EnumExpedidoEn.NoExterior];
             comprobante.Emisor.ExpedidoEn.NoInterior = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.NoInterior]) ? null : datos[(int)EnumExpedidoEn.NoInterior];
             comprobante.Emisor.ExpedidoEn.NombreTienda = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.NombreTienda]) ? null : datos[(int)EnumExpedidoEn.NombreTienda];
            comprobante.Emisor.ExpedidoEn.NoTienda = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.NoTienda]) ? null : datos[(int)EnumExpedidoEn.NoTienda];
             comprobante.Emisor.ExpedidoEn.Pais = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.Pais]) ? null : datos[(int)EnumExpedidoEn.Pais];
            comprobante.Emisor.ExpedidoEn.Referencia = string.IsNullOrEmpty(datos[(int)EnumExpedidoEn.Referencia]) ? null : datos[(int)EnumExpedidoEn.Referencia];
        }

        /// <summary>
        /// Valida que los datos que estan en la linea que contiene los datos del Receptor sean los correctos
        /// </summary>
        /// <param name="linea">Linea que contiene los datos del Receptor</param>
        /// <returns>True - No hubo errores en la validacion de los datos
        ///          False - Hubo errores en la validacion
        /// </returns>
        private void ValidarDatosReceptor(string linea, ref List<string> errores)
        {
            // Uses the same RFC pattern as the emisor, but with a 20-character limit instead of
            // 50. The checks stop at the first failure.
            string[] datos = linea.Split('|');
            EnumReceptor enumReceptor = EnumReceptor.RFCReceptor;

            //verificar el RFC del receptor
            if (datos[(int)enumReceptor].Equals(string.Empty))
                errores.Add("El RFC del receptor no se encuentra");
            else if (datos[(int)enumReceptor].Length > 20)
                errores.Add("El RFC del receptor tiene una longitud mayor a la establecida (20 caracteres)");
            else if (!Regex.IsMatch(datos[(int)enumReceptor], EXPRESION_RFC_CFDI))
                errores.Add("El RFC del receptor esta incorrecto");


            // The name is required and may be at most 150 characters long.
            enumReceptor = EnumReceptor.NombreReceptor;
            //verificar el nombre del receptor
            if (datos[(int)enumReceptor].Equals(string.Empty))
                errores.Add("El nombre del receptor no se encuentra");
            else if (datos[(int)enumReceptor].Length > 150)
                errores.Add("El nombre del receptor tiene una longitud mayor a la establecida (150 caracteres)");


            // The country is required here, although DeserializarDatosReceptor would turn an empty
            // country into null.
            enumReceptor = EnumReceptor.Pais;
            //verificar el pais del receptor
            if (datos[(int)enumReceptor].Equals(string.Empty))
                errores.Add("El pais del receptor no se encuentra");
            else if (datos[(int)enumReceptor].Length > 50)
                errores.Add("El pais del receptor tiene una longitud mayor a la establecida (50 caracteres)");
        }

        /// <summary>
        /// Deserializa la esta línea en un nuevo { Receptor }
        /// </summary>
        /// <param name="datos"></param>
        /// <returns></returns>
        private void DeserializarDatosReceptor(ComprobanteDotnetXML comprobante, string linea)
        {  
            string[] datos = linea.Split('|');

            // RFC and name are copied as they are, and the address fields below turn empty text
            // into null. The receptor's Domicilio object is written into, so it must already
            // exist.
            comprobante.Receptor.RFC = datos[(int)EnumReceptor.RFCReceptor];
            comprobante.Receptor.Nombre = datos[(int)EnumReceptor.NombreReceptor];
            comprobante.Receptor.Domicilio.Calle = string.IsNullOrEmpty(datos[(int)EnumReceptor.Calle]) ? null : datos[(int)EnumReceptor.Calle];
            comprobante.Receptor.Domicilio.CodigoPostal = string.IsNullOrEmpty(datos[(int)EnumReceptor.CodigoPostal]) ? null : datos[(int)EnumReceptor.CodigoPostal];
            comprobante.Receptor.Domicilio.Colonia = string.IsNullOrEmpty(datos[(int)EnumReceptor.Colonia]) ? null : datos[(int)EnumReceptor.Colonia];
            comprobante.Receptor.Domicilio.Estado = string.IsNullOrEmpty(datos[(int)EnumReceptor.Estado]) ? null : datos[(int)EnumReceptor.Estado];
            comprobante.Receptor.Domicilio.Localidad = string.IsNullOrEmpty(datos[(int)EnumReceptor.Localidad]) ? null : datos[(int)EnumReceptor.Localidad];
            comprobante.Receptor.Domicilio.Municipio = string.IsNullOrEmpty(datos[(int)EnumReceptor.Municipio]) ? null : datos[(int)EnumReceptor.Municipio];
            comprobante.Receptor.Domicilio.NoExterior = string.IsNullOrEmpty(datos[(int)EnumReceptor.NoExterior]) ? null : datos[(int)EnumReceptor.NoExterior];
            comprobante.Receptor.Domicilio.NoInterior = string.IsNullOrEmpty(datos[(int)EnumReceptor.NoInterior]) ? null : datos[(int)EnumReceptor.NoInterior];
            comprobante.Receptor.Domicilio.Pais = string.IsNullOrEmpty(datos[(int)EnumReceptor.Pais]) ? null : datos[(int)EnumReceptor.Pais];
            comprobante.Receptor.Domicilio.Referencia = string.IsNullOrEmpty(datos[(int)EnumReceptor.Referencia]) ? null : datos[(int)EnumReceptor.Referencia];
        }

        /// <summary>
        /// Verificar que los datos de los diferentes conceptos sean correctos
        /// </summary>
        /// <param name="datos"></param>
        /// <returns></returns>
        private void ValidarDatosConceptos(List<string> lineas, ref int comienzoConceptos, ref List<string> errores)
        {
            int inicio = comienzoConceptos;
            string[] dato = null;

            // Also covers an expedido-en section that is the last one. For example, four sections
            // with concepts starting at index 4 leave zero concepts.
            if (lineas.Count - comienzoConceptos <= 0)
            {
                errores.Add("Debe existir al menos un concepto");
                return;
            }

            // Every remaining section is checked as a concept, whatever keyword it begins with.
            for (; comienzoConceptos < lineas.Count; comienzoConceptos++)
            {
                // The EnumConcepto values index the raw split, with the leading empty piece
                // included.
                dato = lineas[comienzoConceptos].Split('|');
                EnumConcepto enumConceptos = EnumConcepto.descripcion;
                //ver que la descripcion no viene vacia
                if (dato[(int)enumConceptos].Equals(string.Empty))
                    errores.Add("Uno de los conceptos no tiene descripcion");
                else if (dato[(int)enumConceptos].Length > 300)
                    errores.Add("La descripcion del concepto " + dato[(int)EnumConcepto.descripcion] + "tiene una longitud mayor a la establecida (300 caracteres)");
                else
                {
                    // The numeric checks run only when the description is present and at most 300
                    // characters long, so a concept with a bad description reports only that one
                    // message.
                    try //ver si la cantidad es un decimal
                    {
                        enumConceptos = EnumConcepto.cantidad;
                        // Convert.ToDecimal uses the current culture, and an empty quantity fails
                        // to convert.
                        Convert.ToDecimal(dato[(int)enumConceptos]);
                    }
                    catch (Exception)
                    {
                        errores.Add("La cantidad del concepto '" + dato[(int)EnumConcepto.descripcion] + "' es incorrecta");
                    }

                    try //ver si el importe es un decimal valido
                    {
                        enumConceptos = EnumConcepto.importe;
                        Convert.ToDecimal(dato[(int)enumConceptos]);
                    }
                    catch (Exception)
                    {
                        errores.Add("El importe del concepto '" + dato[(int)EnumConcepto.descripcion] + "' es incorrecta");
                    }

                    //valor unitario del concepto
                    try
                    {
                        Convert.ToDecimal(dato[(int)EnumConcepto.valorUnitario]);
                    }
                    catch (Exception)
                    {
                        errores.Add("El valor unitario del concepto '" + dato[(int)EnumConcepto.descripcion] + "' es incorrecta");
                    }

                    //impuesto retenido (solo verificar el importe)
                    try
                    {
                        // An empty retained-tax amount counts as 0.0 and passes. Only non-empty
                        // text that is not a decimal is reported.
                        Convert.ToDecimal(dato[(int)EnumConcepto.importeImpuestoRetenidoConcepto].Equals(string.Empty) ? "0.0" : dato[(int)EnumConcepto.importeImpuestoRetenidoConcepto]);
                    }
                    catch (Exception)
                    {
                        //ver que no venga vacio el importe
                        if (!dato[(int)EnumConcepto.importeImpuestoRetenidoConcepto].Equals(string.Empty))
                            errores.Add("El importe del impuesto retenido del concepto '" + dato[(int)EnumConcepto.descripcion] + "' es incorrecta");
                    }


                    //impuestro trasladado
                    try   //ver el importe del impuesto
                    {
                        // Same rule for the transferred-tax amount: empty passes, and non-numeric
                        // text is reported.
                        Convert.ToDecimal(dato[(int)EnumConcepto.importeImpuestoTrasladadoConcepto].Equals(string.Empty) ? "0.0" : dato[(int)EnumConcepto.importeImpuestoTrasladadoConcepto]);
                    }
                    catch (Exception)
                    {
                        //ver que no venga vacio el importe
                        if (!dato[(int)EnumConcepto.importeImpuestoTrasladadoConcepto].Equals(string.Empty))
                            errores.Add("El importe del impuesto trasladado del concepto '" + dato[(int)EnumConcepto.descripcion] + "' es incorrecta");
                    }
                }
            }
        }

        /// <summary>
        /// Deserializa las líneas de la 4 en adelante del archivo
        /// </summary>
        /// <param name="datos"></param>
        /// <returns></returns>
        private void DeserializarDatosConceptos(ComprobanteDotnetXML comprobante, List<string> lineas, ref int comienzoConceptos)
        {
            int inicio = comienzoConceptos;
            int numConcepto = 0;
            string[] dato = null;

            // One slot per remaining section. For example, six sections with concepts starting at
            // index 4 give an array of 2.
            comprobante.Conceptos = new ConceptoDotnetXML[lineas.Count - comienzoConceptos];

            for (; comienzoConceptos < lineas.Count; ++comienzoConceptos)
            {
                // Maps the list index to an array slot, so that index 4 goes to slot 0 and index 5
                // to slot 1 when concepts start at 4.
                numConcepto = comienzoConceptos - inicio;

                dato = lineas[comienzoConceptos].Split('|');

                comprobante.Conceptos[numConcepto] = new ConceptoDotnetXML();
                //cantidad del concepto
                try
                {
                    // A quantity or amount that fails to convert is left at its default value.
                    comprobante.Conceptos[numConcepto].Cantidad = Convert.ToDecimal(dato[(int)EnumConcepto.cantidad]);
                }
                catch (Exception)
                {                   
                }

                //descripcion del concepto
                comprobante.Conceptos[numConcepto].Descripcion = dato[(int)EnumConcepto.descripcion];
                //importe del concepto
                try
                {
                    comprobante.Conceptos[numConcepto].Importe = Convert.ToDecimal(dato[(int)EnumConcepto.importe]);
                }
                catch (Exception)
                {                    
                }

                //impuesto retenido del concepto
                comprobante.Conceptos[numConcepto].ImpuestoRetenidoConcepto = string.IsNullOrEmpty(dato[(int)EnumConcepto.impuestoRetenidoConcepto]) ? null : dato[(int)EnumConcepto.impuestoRetenidoConcepto];

                //impuesto trasladado del concepto
                comprobante.Conceptos[numConcepto].ImpuestoTrasladadoConcepto = string.IsNullOrEmpty(dato[(int)EnumConcepto.impuestoTrasladadoConcepto]) ? null : dato[(int)EnumConcepto.impuestoTrasladadoConcepto];

                //no identificacion del concepto
                comprobante.Conceptos[numConcepto].NoIdentificacion = string.IsNullOrEmpty(dato[(int)EnumConcepto.noIdentificacion]) ? null : dato[(int)EnumConcepto.noIdentificacion];

                //tasa trasladado
                comprobante.Conceptos[numConcepto].TasaImpuestoTrasladadoConcepto = Convert.ToDecimal(dato[(int)EnumConcepto.tasaImpuestoTrasladadoConcepto].Equals(string.Empty) ? "0" : dato[(int)EnumConcepto.tasaImpuestoTrasladadoConcepto]);

                //unidad de medidad del concepto
                comprobante.Conceptos[numConcepto].Unidad = string.IsNullOrEmpty(dato[(int)EnumConcepto.unidad]) ? null : dato[(int)EnumConcepto.unidad];
                //valor unitario del concepto
                comprobante.Conceptos[numConcepto].ValorUnitario = Convert.ToDecimal(dato[(int)EnumConcepto.valorUnitario]);
                //importe impuesto retenido del concepto
                comprobante.Conceptos[numConcepto].ImporteImpuestoRetenidoConcepto = Convert.ToDecimal(dato[(int)EnumConcepto.importeImpuestoRetenidoConcepto].Equals(string.Empty) ? "0" : dato[(int)EnumConcepto.importeImpuestoRetenidoConcepto]);
                //importe impuesto trasladado del concepto
                comprobante.Conceptos[numConcepto].ImporteImpuestoTrasladadoConcepto = Convert.ToDecimal(dato[(int)EnumConcepto.importeImpuestoTrasladadoConcepto].Equals(string.Empty) ? comprobante.Conceptos[numConcepto].TasaImpuestoTrasladadoConcepto != 0.00m ? (comprobante.Conceptos[numConcepto].Importe * comprobante.Conceptos[numConcepto].TasaImpuestoTrasladadoConcepto / 100.00m).ToString() : "0" : dato[(int)EnumConcepto.importeImpuestoTrasladadoConcepto]);

                // The empty catch lets a section that ends before these columns, or any failure in
                // this step, pass without the education complement.
                try
                {
                    // The education complement is built only when the student name is present.
                    // CURP, level and RVOE are then copied as they are, even when empty.
                    if (!string.IsNullOrEmpty(dato[(int)EnumConcepto.nombreAlumno])) {
                        var iedu = new ComplementoConceptoIedu();
                        iedu.NombreAlumno = dato[(int)EnumConcepto.nombreAlumno];
                        iedu.Curp = dato[(int)EnumConcepto.curp];
                        iedu.NivelEducativo = dato[(int)EnumConcepto.nivelEducativo];
                        iedu.AutRVOE = dato[(int)EnumConcepto.autRVOE];
                        // The payer RFC is set only when present.
                        if (!string.IsNullOrEmpty(dato[(int)EnumConcepto.rfcPago])) {
                            iedu.RfcPago = dato[(int)EnumConcepto.rfcPago];
                        }
                        // The concept ends up with a one-element Items array that holds iedu.
                        comprobante.Conceptos[numConcepto].Items = new ComplementoConceptoIedu[] { iedu };
                        comprobante.Conceptos[numConcepto].Items[0] = new ComplementoConceptoIedu();
                        comprobante.Conceptos[numConcepto].Items[0] = iedu;
                        iedu = null;
                    }
                }
                catch {
                    //Intencionalmente vacio 
                }
                try {
                    // A local tax is added only when its type field is present. As with the
                    // education complement, the catch lets short sections pass without one.
                    if (!string.IsNullOrEmpty(dato[(int)EnumConcepto.ImpuestoLocalTipo])) {
                        var imp = new ImpuestoLocal();
                        imp.Tipo = dato[(int)EnumConcepto.ImpuestoLocalTipo];
                        imp.Nombre = string.IsNullOrEmpty(dato[(int)EnumConcepto.ImpuestoLocalNombre]) ? null : dato[(int)EnumConcepto.ImpuestoLocalNombre];
                        // An empty rate is read as 0.
                        imp.Tasa = !string.IsNullOrEmpty(dato[(int)EnumConcepto.ImpuestoLocalTasa]) ? Convert.ToDecimal(dato[(int)EnumConcepto.ImpuestoLocalTasa]) : 0.00m;
                        if (!string.IsNullOrEmpty(dato[(int)EnumConcepto.ImpuestoLocalImporte])) {
                            imp.Importe = Convert.ToDecimal(dato[(int)EnumConcepto.ImpuestoLocalImporte]);
                        } else {
                            // An empty amount is derived from the concept amount. For example,
                            // Importe 1000 with Tasa 3 gives 1000 × 0.03 = 30. With a zero rate
                            // the amount is 0.
                            imp.Importe = imp.Tasa != 0.00m ? comprobante.Conceptos[numConcepto].Importe * (imp.Tasa / 100.00m) : 0.00m;
                        }
                        if (comprobante.Conceptos[numConcepto].ImpuestosLocales == null) {
                            comprobante.Conceptos[numConcepto].ImpuestosLocales = new ImpuestoLocal[1];
                        }
                        // Only slot 0 is written, so each concept holds at most one local tax.
                        comprobante.Conceptos[numConcepto].ImpuestosLocales[0] = imp;
                        imp = null;
                    }
                } catch {
                    //Intencionalmente vacio 
                }

            } //for

            // Reads the totals from the comprobante section, shifted as in
            // DeserializarDatosComprobante. This is the list entry that Deserialize padded.
            dato = lineas[2].Split('|');
            dato = dato.Skip(1).ToArray();

            // An empty total is summed from the concepts, so retained amounts of 10 and 5 give 15.
            // A given total is used as written, even when it differs from that sum.
            comprobante.Impuestos.TotalImpuestosRetenidos = dato[(int)EnumComprobanteTXT.TotalImpuestosRetenidos].Equals(string.Empty)
                                                            ? comprobante.Conceptos.Sum(item => item.ImporteImpuestoRetenidoConcepto)
                                                            : Convert.ToDecimal(dato[(int)EnumComprobanteTXT.TotalImpuestosRetenidos]);
            // Same rule for transferred taxes, using each concept's derived or given transferred
            // amount.
            comprobante.Impuestos.TotalImpuestosTrasladados = dato[(int)EnumComprobanteTXT.TotalImpuestosTrasladados].Equals(string.Empty)
                                                            ? comprobante.Conceptos.Sum(item => item.ImporteImpuestoTrasladadoConcepto)
                                                            : Convert.ToDecimal(dato[(int)EnumComprobanteTXT.TotalImpuestosTrasladados]);

            // Additional fields are always cleared, since no section of the text fills them.
            comprobante.CamposAdicionalesComprobante = null;
        }

        /// <summary>
        /// Hace una deserializacion del flujo dado
        /// </summary>
        /// <param name="serializationStream">El flujo a deserializar</param>
        /// <returns>El ComprobanteCFD</returns>
        public Object Deserialize(Stream serializationStream)
        {
            // The reader is not disposed here, so the caller's stream is not closed by this call.
            return this.Deserialize(new StreamReader(serializationStream));
        }

        /// <summary>
        /// Metodo para serializar los datos de un comprobante CFD a un archivo de texto siguiendo las especificaciones
        /// <remarks>No implementado</remarks>
        /// </summary>
        /// <param name="serializationStream">El stream de donde se va a escribir la serializacion de los datos</param>
        /// <param name="graph">El objeto ComprobanteCFD a serializar</param>
        public void Serialize(Stream serializationStream, Object graph)
        {
            // The exact runtime type is compared, so an instance of a type derived from
            // ComprobanteDotnetXML is rejected as well.
            if (graph.GetType() != typeof(ComprobanteDotnetXML))
                throw new ArgumentException("No se puede serializar objetos que no sean de tipo ComprobanteCFD");

            this.Serialize(serializationStream, (ComprobanteDotnetXML)graph);
        }

        private void Serialize(Stream serializationStream, ComprobanteDotnetXML graph)
        {
        }

        public ISurrogateSelector SurrogateSelector
        {
            get { return this.surrogateSelector; }
            set { this.surrogateSelector = value; }
        }
    }
}
