/*
 * Groups the donataria complement, created up front so it starts non-null, with the local taxes
 * part, which starts null.
 */
namespace CFD
{
    public class Complemento
    {
        ComplementoDonataria _donatarias = new ComplementoDonataria();
        public ComplementoDonataria Donatarias
        {
            get { return _donatarias; }
            set { _donatarias = value; }
        }

        public ImpuestoLocal ImpuestosLocales { get; set; }

        public Complemento()
        {

        }
    }
}
