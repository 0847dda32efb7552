/*
 * Renders an invoice (Comprobante) to PDF bytes with the embedded report
 * CFD.Reportes.ReporteCFDI.rdlc and can write them to a file. GenerarPDFBytes formats the amounts,
 * prepares the two-dimensional barcode data, wraps each part of the invoice in a BindingSource,
 * builds a flat tax list from the invoice taxes, the local tax complement and the IVA and ISR
 * retention fields, then registers nine named data sources and two parameters before rendering.
 * GenerarArchivoPdf only saves what GenerarPDFBytes returns.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Microsoft.Reporting.WinForms;
using System.Reflection;
using System.Windows.Forms;
using System.Drawing.Imaging;
using DorvaTec.Tools;

namespace CFD
{
    public class PDF
    {
        public PDF() { 
        
        }

        /// <summary>
        /// Genera un archivo PDF a partir de un comprobante
        /// </summary>
        /// <param name="cfdi">Comprobante del cual se obtiene la información</param>
        /// <param name="NombreArchivo">Ruta del archivo final</param>
        public bool GenerarArchivoPdf(Comprobante cfdi, string NombreArchivo)
        {
            // Rendering comes first, so a report error throws before any file is created;
            // FileMode.Create then replaces an existing file at that path. The method returns true
            // whenever it completes, and errors surface as exceptions.
            Byte[] bytes = this.GenerarPDFBytes(cfdi);
            FileStream fs = new FileStream(@NombreArchivo, FileMode.Create);
            fs.Write(bytes, 0, bytes.Length);
            fs.Close();
            
            return true;
        }

        /// <summary>
        /// Genera un array de bytes que contiene un archivo PDF a partir de un comprobante
        /// </summary>
        /// <param name="cfdi">Comprobante del cual se obtiene la información</param>
        /// <returns>Array de bytes que conforman un archivo PDF</returns>
        public Byte[] GenerarPDFBytes(Comprobante cfdi)
        {
            Warning[] warnings;
            string[] streamids;
            string mimeType, encoding, filenameExtension;
            LocalReport ReportePDF = new LocalReport();
            List<ReportParameter> parametros = new List<ReportParameter>();

            // This is the same object the caller passed, so the formatting below alters the
            // caller's invoice; the taxes are copied before their names get suffixes.
            Comprobante cfdiFactura = cfdi;

            // Formato para el Subtotal
            cfdiFactura.Subtotal = Convert.ToDouble(cfdi.Subtotal).ToString("0.00");
            // Formato para el Total
            cfdiFactura.Total = Convert.ToDouble(cfdi.Total).ToString("0.00");

            // Creacion de CBB
            ImagenCBB dataCabb = new ImagenCBB();
            // The barcode object needs issuer and receiver RFC, total and stamp UUID before
            // CrearCodigoBarrasBidimensionalComprobante runs.
            dataCabb.RFCEmisor = cfdi.DatosEmisor.RFC;
            dataCabb.RFCReceptor = cfdi.DatosReceptor.RFC;
            // cfdi.Total is the property just reformatted (for example '1500' became '1500.00'),
            // so ToDecimal reads the two-decimal text.
            dataCabb.Total = Convert.ToDecimal(cfdi.Total);
            dataCabb.UUID = cfdi.TimbreFiscal.UUID;
            dataCabb.CrearCodigoBarrasBidimensionalComprobante();
            // Fin Creacion de CBB

            // Carga de archivo de reporte
            Stream FileReporte = Assembly.GetExecutingAssembly().GetManifestResourceStream("CFD.Reportes.ReporteCFDI.rdlc");
            // The definition comes from the manifest resource stream. EnableExternalImages lets
            // the report show images referenced from outside the report instead of only embedded
            // ones.
            ReportePDF.LoadReportDefinition(FileReporte);
            ReportePDF.EnableExternalImages = true;
            // Fin Carga de archivo de reporte

            // Creacion de los bindingSource

            // Comprobante
            BindingSource bindingSource1 = new BindingSource();
            // Each BindingSource wraps one part of the invoice; the report datasets receive them
            // under the names given to the ReportDataSource objects further down.
            bindingSource1.DataSource = cfdi;

            // Emisor
            BindingSource bindingSource2 = new BindingSource();
            bindingSource2.DataSource = cfdi.DatosEmisor;

            // Receptor
            BindingSource bindingSource3 = new BindingSource();
            bindingSource3.DataSource = cfdi.DatosReceptor;

            // Timbre
            BindingSource bindingSource4 = new BindingSource();
            bindingSource4.DataSource = cfdi.TimbreFiscal;

            // ExpedidoEn
            BindingSource bindingSource5 = new BindingSource();
            bindingSource5.DataSource = cfdi.DatosExpedidoEn;

            // Conceptos
            BindingSource bindingSource6 = new BindingSource();
            bindingSource6.DataSource = cfdi.ConceptosComprobante;

            // Codigo de barras bidimensional
            BindingSource bindingSource7 = new BindingSource();
            bindingSource7.DataSource = dataCabb;

            // Inpuestos
            BindingSource bindingSource8 = new BindingSource();

            // Regimenes
            BindingSource bindingSource9 = new BindingSource();
            // bindingSource8 stays without data until the tax list below is complete.
            bindingSource9.DataSource = cfdi.DatosEmisor.Regimenes;

            Impuestos impuestos = new Impuestos();
            List<Impuesto> impuestosLista = new List<Impuesto>();
            
            if (cfdi.Impuestos != null && cfdi.Impuestos.ImpuestosCFD != null)
            {
                // Taxes are copied into new Impuesto objects so the name suffixes added below
                // change only the printed list, not cfdi.Impuestos.
                foreach (Impuesto imp in cfdi.Impuestos.ImpuestosCFD.Select(i => new Impuesto { Tipo = i.Tipo, NombreImpuesto = i.NombreImpuesto, Tasa = i.Tasa, Importe = i.Importe }))
                {
                    // A tax is kept when it has a rate or is a retention, so a transfer without a
                    // rate is left out of the printed list.
                    if (imp.Tasa != null || imp.Tipo == TipoImpuesto.R)
                    {
                        if (imp.Tipo == TipoImpuesto.R)
                        {
                            imp.NombreImpuesto += " RETENIDO";
                        }
                        else
                        {
                            // Transfers show their rate as a whole percentage: NombreImpuesto
                            // 'IVA' with Tasa '16.00' becomes 'IVA 16%'. The '#0' format rounds a
                            // fractional rate to a whole number.
                            imp.NombreImpuesto += " " + Convert.ToDecimal(imp.Tasa).ToString("#0") + "%";
                        }
                        
                        imp.Importe = imp.Importe.ToString();

                        impuestosLista.Add(imp);
                    }
                }
            }

            if (cfdi.Complemento != null && cfdi.Complemento.ImpuestosLocales != null)
            {
                // Se cargan los impuestos locales
                if (cfdi.Complemento.ImpuestosLocales.TrasladosLocales != null && cfdi.Complemento.ImpuestosLocales.TrasladosLocales.Length != 0)
                {
                    // Each local transfer from the complement becomes a transfer entry under its
                    // own name, with rate and amount as text.
                    foreach (TrasladoLocal impLocal in cfdi.Complemento.ImpuestosLocales.TrasladosLocales)
                    {
                        Impuesto imp = new Impuesto();
                        imp.NombreImpuesto = impLocal.ImpuestoLocalTraslado;
                        imp.Tipo = TipoImpuesto.T;
                        imp.Tasa = impLocal.TasaTraslado.ToString();
                        imp.Importe = impLocal.ImporteTraslado.ToString();

                        impuestosLista.Add(imp);
                    }
                }

                // se cargan las retenciones locales
                if (cfdi.Complemento.ImpuestosLocales.RetencionesLocales != null && cfdi.Complemento.ImpuestosLocales.RetencionesLocales.Length != 0)
                {
                    foreach (RetencionLocal impLocal in cfdi.Complemento.ImpuestosLocales.RetencionesLocales)
                    {
                        Impuesto imp = new Impuesto();
                        // Local retentions get the prefix 'Ret. ' and are marked as retentions.
                        imp.NombreImpuesto = "Ret. " + impLocal.ImpuestoLocalRetencion;
                        imp.Tipo = TipoImpuesto.R;
                        imp.Importe = impLocal.ImporteRetencion.ToString();
                        imp.Tasa = impLocal.TasaRetencion.ToString();

                        impuestosLista.Add(imp);
                    }
                }
            }

            if (!String.IsNullOrEmpty(cfdi.IVARetenido) && Convert.ToDouble(cfdi.IVARetenido) > 0)
            {
                Impuesto imp = new Impuesto();
                imp.NombreImpuesto = "IVA RETENIDO";
                // Se carga el importe de la retencion
                imp.Importe = cfdi.IVARetenido;

                impuestosLista.Add(imp);
            }

            if (!String.IsNullOrEmpty(cfdi.ISR) && Convert.ToDouble(cfdi.ISR) > 0)
            {
                Impuesto imp = new Impuesto();
                imp.NombreImpuesto = "ISR RETENIDO";
                // Se carga el importe de la retencion
                imp.Importe = cfdi.ISR;

                impuestosLista.Add(imp);
            }

            // The printed order is invoice taxes, local transfers, local retentions, IVA
            // retention, then ISR retention.
            impuestos.ImpuestosCFD = impuestosLista.ToArray();
            // Impuestos
            bindingSource8.DataSource = impuestos.ImpuestosCFD;

            // Se cargan los datasources
            ReportDataSource ds_Comprobante = new ReportDataSource("ds_Comprobante", bindingSource1);
            ReportDataSource ds_Emisor = new ReportDataSource("ds_Emisor", bindingSource2);
            ReportDataSource ds_Receptor = new ReportDataSource("ds_Receptor", bindingSource3);
            ReportDataSource ds_Timbre = new ReportDataSource("ds_Timbre", bindingSource4);
            ReportDataSource ds_ExpedidoEn = new ReportDataSource("ds_ExpedidoEn", bindingSource5);
            ReportDataSource ds_Conceptos = new ReportDataSource("ds_Conceptos", bindingSource6);
            ReportDataSource ds_CBB = new ReportDataSource("ds_CBB", bindingSource7);
            ReportDataSource ds_Impuesto = new ReportDataSource("ds_Impuesto", bindingSource8);
            ReportDataSource ds_Regimen = new ReportDataSource("ds_Regimen", bindingSource9);

            // These names must match the dataset names in the RDLC definition, or rendering fails
            // because a data source was not supplied.
            ReportePDF.DataSources.Add(ds_Comprobante);
            ReportePDF.DataSources.Add(ds_Emisor);
            ReportePDF.DataSources.Add(ds_Receptor);
            ReportePDF.DataSources.Add(ds_Timbre);
            ReportePDF.DataSources.Add(ds_ExpedidoEn);
            ReportePDF.DataSources.Add(ds_Conceptos);
            ReportePDF.DataSources.Add(ds_CBB);
            ReportePDF.DataSources.Add(ds_Impuesto);
            ReportePDF.DataSources.Add(ds_Regimen);

            // The Emisor is built again from IDEmisor only to read ColorFactura. Both parameter
            // names must exist in the report definition.
            String ImporteTotalLetra =  cfdi.ImporteEnLetra();
            Emisor emisor = new Emisor(cfdi.DatosEmisor.IDEmisor);
            
            parametros.Add(new ReportParameter("ImporteTotalLetra", ImporteTotalLetra, false));
            parametros.Add(new ReportParameter("colorFactura", emisor.ColorFactura, false));

            ReportePDF.SetParameters(parametros);

            // Render with 'PDF' and null device info returns the whole document as one byte array;
            // warnings, MIME type and stream ids are discarded.
            byte[] bytes = ReportePDF.Render("PDF", null, out mimeType, out encoding, out filenameExtension, out streamids, out warnings);

            // Liberamos el reporte
            ReportePDF.Dispose();

            return bytes;
        }
    }
}
