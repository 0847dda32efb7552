using System;
using System.Linq;
using System.Threading;

namespace AdaptadorCFD
{
    /// <summary>
    /// Complemento del cfdi que se le asigna al receptor posterior a la facturacion
    /// </summary>
    public class ComplementoCFDI : Complemento
    {
        /// <summary>
        /// La version del cfd que se ha aceptado
        /// </summary>
        public string Version
        {
            get { return this.BuscarAtributo("version"); }
        }

        /// <summary>
        /// Es la fecha y la hora de certificacion de la operacion correspondiente,
        /// la cual debera ser expresada en la forma (AAAA-MM-DDThh:mm:ss) con el uso de la hora local y 
        /// en el formato de 24 horas referido al centro del pais.
        /// </summary>
        public DateTime FechaTimbrado
        {
            get
            {
                // Parsed with the current thread culture, so the result depends on the machine's
                // locale.
                return Convert.ToDateTime(this.BuscarAtributo("FechaTimbrado"), Thread.CurrentThread.CurrentCulture);
            }
        }

        /// <summary>
        /// El sello del CFD al que hace referencia el timbre.
        /// </summary>
        public string SelloCFD
        {
            get
            {
                return this.BuscarAtributo("selloCFD");
            }
        }

        /// <summary>
        /// El numero del certificado del SAT a usar.
        /// </summary>
        public string NoCertificadoSAT
        {
            get
            {
                return this.BuscarAtributo("noCertificadoSAT");
            }
        }

        /// <summary>
        /// El sello del SAT.
        /// </summary>
        public string SelloSat
        {
            get
            {
                return this.BuscarAtributo("selloSAT");
            }
        }

        /// <summary>
        /// El folio fiscal asignado por el SAT de la factura.
        /// </summary>
        public Guid UUID
        {
            get
            {
                // Throws when the attribute is not in Guid form.
                return new Guid(this.BuscarAtributo("UUID"));
            }
        }

        public ComplementoCFDI()
        { }

        /// <summary>
        /// Busca el atributo dentro del elemento que corresponda al SAT
        /// </summary>
        /// <param name="nombreAtributo">El nombre del atributo</param>
        /// <returns>El valor del atributo</returns>
        private string BuscarAtributo(string nombreAtributo)
        {
            return this.Any.Where(x => x.Name.Equals("tfd:TimbreFiscalDigital")).First().Attributes[nombreAtributo].Value;
        }
    }
}
