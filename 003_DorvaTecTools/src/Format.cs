using System;
using System.Globalization;

namespace DorvaTec.Tools
{
    /// <summary>
    /// Formats dates and amounts for display, in the forms that Validation and Database read back.
    /// </summary>
    public static class Format
    {
        private static readonly CultureInfo Mexico = CultureInfo.GetCultureInfo("es-MX");

        /// <summary>
        /// A date as dd/MM/yyyy; null or DBNull give an empty string.
        /// </summary>
        public static string Fecha(object fecha)
        {
            if (fecha == null || fecha == DBNull.Value)
                return string.Empty;
            return FormatFecha(Convert.ToDateTime(fecha, Mexico), FormatoFecha.ddMMyyyySlash);
        }

        /// <summary>
        /// An amount as $1,234.50; null or DBNull give an empty string.
        /// </summary>
        public static string Currency(object importe)
        {
            if (importe == null || importe == DBNull.Value)
                return string.Empty;
            return Convert.ToDecimal(importe, CultureInfo.InvariantCulture).ToString("$#,##0.00", CultureInfo.InvariantCulture);
        }

        public static string FormatFecha(DateTime fecha, FormatoFecha formato)
        {
            switch (formato)
            {
                case FormatoFecha.MMddyyyySlash:
                    return fecha.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture);
                case FormatoFecha.SAT:
                    return fecha.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                case FormatoFecha.ddMMyyyyHHmmssSlash:
                    return fecha.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture);
                case FormatoFecha.FechaCompleta:
                    return fecha.ToString("dddd, dd 'de' MMMM 'de' yyyy", Mexico);
                case FormatoFecha.HHMMDDTimeSignNoHour:
                    return fecha.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
                default:
                    return fecha.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
            }
        }
    }
}
