using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using BarcodeLib.Barcode.QRCode;

namespace CFD
{
    public class ImagenCBB
    {
        /// <summary>
        /// Alto de la imagen del código de barras bidimensional.
        /// </summary>
        public const int ALTO = 145;
        /// <summary>
        /// Ancho de la imagen del código de barras bidimensional.
        /// </summary>
        public const int ANCHO = 145;
        /// <summary>
        /// Máximo de intentos para poder visualizar la imagen correctamente.
        /// </summary>
        public const int MAXIMO_INTENTOS = 100;

        /// <summary>
        /// Margen en pixeles del código de barras.
        /// </summary>
        public const int MARGEN = 5;

        /// <summary>
        /// Código de barras QR que contiene la información del CBB.
        /// </summary>
        private QRCode _codigo;

        /// <summary>
        /// Obtiene o asigna la imagen del código de barras bidimensional.
        /// </summary>
        public Byte[] Imagen { get; set; }

        /// <summary>
        /// Obtiene o asigna el RFC del emisor del comprobante.
        /// </summary>
        public string RFCEmisor { get; set; }

        /// <summary>
        /// Obtiene o asigna el RFC del receptor del comprobante.
        /// </summary>
        public string RFCReceptor { get; set; }

        /// <summary>
        /// Obtiene o asigna el total del comprobante.
        /// </summary>
        public decimal Total { get; set; }

        /// <summary>
        /// Obtiene o asigna el UUID del timbre fiscal del comprobante.
        /// </summary>
        public string UUID { get; set; }

        /// <summary>
        /// Constructor por omisión.
        /// </summary>
        public ImagenCBB()
        {
            this._codigo = new QRCode();
            // ModuleSize and margins fix the drawn size; the bitmap below is 145 by 145 pixels and
            // anything larger is clipped.
            this._codigo.ModuleSize = (float)3.0;
            this._codigo.Encoding = QRCodeEncoding.BYTE;
            this._codigo.Version = QRCodeVersion.Auto;
            this._codigo.ECL = ErrorCorrectionLevel.L;
            this._codigo.TopMargin = MARGEN;
            this._codigo.RightMargin = MARGEN;
            this._codigo.BottomMargin = MARGEN;
            this._codigo.LeftMargin = MARGEN;
        }

        /// <summary>
        /// Crea el código de barras bidimensional correspondiente al comprobante.
        /// </summary>
        public void CrearCodigoBarrasBidimensionalComprobante()
        {
            if (String.IsNullOrEmpty(this.RFCEmisor))
            {
                throw new Exception("No se pudo crear la imagen del código de barras bidimensional del comprobante, debido a que se debe de especificar el RFC del emisor.");
            }

            if (String.IsNullOrEmpty(this.RFCReceptor))
            {
                throw new Exception("No se pudo crear la imagen del código de barras bidimensional del comprobante, debido a que se debe de especificar el RFC del receptor.");
            }

            // Only null is rejected here; an empty UUID is accepted and encoded as an empty id.
            if (this.UUID == null)
            {
                throw new Exception("No se pudo crear la imagen del código de barras bidimensional del comprobante, debido a que se debe de especificar el UUID del timbre del comprobante.");
            }

            var culture = new CultureInfo("es-MX");

            // The total always has six decimals; the group separator comma is removed, so 1234.5
            // becomes "1234.500000".
            this._codigo.Data = "?re=" + this.RFCEmisor + "&rr=" + this.RFCReceptor + "&tt=" + this.Total.ToString("F6", culture).Replace(",", String.Empty);
            this._codigo.Data += "&id=" + this.UUID.ToString().ToUpper();

            // Redraws until the bitmap holds only pure white and black pixels, up to 99 passes;
            // after that the last image is kept whatever its content.
            var intentos = 1;
            var imagen = new Bitmap(ALTO, ANCHO);
            do
            {
                var grafica = Graphics.FromImage(imagen);
                var destino = new Point(0, 0);
                this._codigo.drawBarcode(grafica);
                grafica.DrawImage(imagen, destino);
                intentos++;
                grafica.Flush();
                grafica.Dispose();

            } while (intentos < MAXIMO_INTENTOS && !this.VerificarImagen(imagen));

            var ms = new MemoryStream();
            imagen.Save(ms, ImageFormat.Bmp);
            imagen.Dispose();
            this.Imagen = ms.ToArray();
        }

        /// <summary>
        /// Método que verifica que se despliega un imágen diferente que una 
        /// pantalla de pixeles con un solo color.
        /// </summary>
        /// <param name="imagen">
        /// Imagen a verificar.
        /// </param>
        /// <returns>
        /// Retorna true si se desplega un código de barras diferente a una 
        /// pantalla de pixeles con un solo color.
        /// </returns>
        private bool VerificarImagen(Bitmap imagen)
        {
            // Starts at 1, so row 0 and column 0 are never checked.
            for (int pixelAncho = 1; pixelAncho < ANCHO; pixelAncho++)
            {
                for (int pixelAlto = 1; pixelAlto < ALTO; pixelAlto++)
			    {
			        var pixel =  imagen.GetPixel(pixelAncho, pixelAlto);
                    // Any anti-aliased grey pixel fails the check and triggers another draw.
                    if (pixel.Name != "ffffffff" && pixel.Name != "ff000000")
                    {
                        return false;
                    }
			    }
            }

            return true; 
        }

    }

   
}
