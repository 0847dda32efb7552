/*
 * VersionCFDI members carry their version text in Description attributes.
 */
using System.ComponentModel;

namespace CFD.Enums
{
    public enum VersionCFDI
    {
        [Description("3.3")]
        V33,
        [Description("3.2")]
        V32
    }
    public enum TipoArchivo
    {
        xml,
        txt
    }
}
