using System;
using System.ComponentModel;
using System.Reflection;

namespace CFD.Helpers.Extensiones
{
    /// <summary>
    /// Returns the DescriptionAttribute text of an enum member, or its name when the attribute is
    /// missing.
    /// </summary>
    public static class CFDI33{
        /// <summary>
        /// Permite obtener la descripción de una enumeración en base a lo que dice la propiedad Descripción de la descripción
        /// </summary>
        /// <param name="value">La enumeración</param>
        /// <returns></returns>
        public static string Descripcion(this Enum value)
        {
            // GetField returns null for a value that is not a defined member, such as a
            // combination of flags or a cast number, and the call then throws
            // NullReferenceException.
            DescriptionAttribute[] attributes =  (DescriptionAttribute[])value.GetType().GetField(value.ToString()).GetCustomAttributes(typeof(DescriptionAttribute),false);
            if (attributes.Length > 0)
               return attributes[0].Description;

            return value.ToString();
        }
    }
}
