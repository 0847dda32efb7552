/*
 * Checks Validation.IsValid against valid and invalid samples for each kind of value, and the HTML
 * list of collected errors. It also checks that the Format output can be read back by Validation
 * and Database, how Database handles 12 a.m. and 12 p.m., that an instance connection string
 * leaves the static one alone, and the MD5 hex digest.
 */
using System;
using DorvaTec.Tools;
using Xunit;
using Tipo = DorvaTec.Tools.Validation.ValidTypeEnum;

namespace DorvaTecTools.Tests
{
    public class ValidacionTests
    {
        [Theory]
        [InlineData(Tipo.Money, "$1,000")]
        [InlineData(Tipo.Money, "-12,234,567.89")]
        [InlineData(Tipo.Rfc, "PEPJ800101AB1")]
        [InlineData(Tipo.Email, "ventas.mx@example.com")]
        [InlineData(Tipo.Date, "10/05/2012")]
        [InlineData(Tipo.DateTime, "10/05/2012 9:30:00 p.m.")]
        [InlineData(Tipo.Telephone, "(55) 1234-5678")]
        [InlineData(Tipo.Horario, "8:00-17:30")]
        public void ValoresValidos(Tipo tipo, string valor)
        {
            Assert.True(Validation.IsValid(tipo, valor));
        }

        [Theory]
        [InlineData(Tipo.Money, "12a")]
        [InlineData(Tipo.Money, "$")]
        [InlineData(Tipo.Rfc, "PEP800101AB1")]
        [InlineData(Tipo.Rfc, "pepj800101ab1")]
        [InlineData(Tipo.Email, "ventas@")]
        [InlineData(Tipo.Numeric, "")]
        public void ValoresInvalidos(Tipo tipo, string valor)
        {
            Assert.False(Validation.IsValid(tipo, valor));
        }

        [Fact]
        public void VacioPermitidoYErroresAcumulados()
        {
            var validacion = new Validation();
            Assert.True(Validation.IsValid(Tipo.Numeric, null, true));
            Assert.False(validacion.ErrorExist());

            validacion.AddError("RFC", "RFC invalido");

            // Each error becomes a list item whose title is the field name, followed by a newline,
            // inside a ul with the error class.
            Assert.Equal("<ul class=\"error\"><li title=\"RFC\">RFC invalido</li>" + Environment.NewLine + "</ul>", validacion.GetErrors());
        }

        [Fact]
        public void FechasEImportesSeFormateanComoSeLeen()
        {
            var fecha = new DateTime(2012, 5, 10, 14, 5, 9);

            // Fecha writes day, month and four-digit year, and DBNull gives an empty string.
            Assert.Equal("10/05/2012", Format.Fecha(fecha));
            Assert.Equal(string.Empty, Format.Fecha(DBNull.Value));
            Assert.Equal("2012-05-10T14:05:09", Format.FormatFecha(fecha, FormatoFecha.HHMMDDTimeSignNoHour));
            Assert.Equal("jueves, 10 de mayo de 2012", Format.FormatFecha(fecha, FormatoFecha.FechaCompleta));
            // The formatted amount is checked again by IsValid and CleanMoney, so formatting and
            // parsing have to agree.
            string importe = Format.Currency(1234567.5m);
            Assert.Equal("$1,234,567.50", importe);
            Assert.True(Validation.IsValid(Tipo.Money, importe));
            Assert.Equal(1234567.5m, Database.CleanMoney(importe));
            Assert.Equal(new DateTime(2012, 5, 10), Database.CreateDate(Format.Fecha(fecha)));
            Assert.Equal(new DateTime(2012, 5, 10, 0, 30, 0), Database.CreateDate("10/05/2012 12:30:00 a.m."));
            // The ISO text writes the hour without a leading zero, so 0:30:00 and not 00:30:00.
            Assert.Equal("2012-05-10 0:30:00", Database.CreateISODate("10/05/2012 12:30:00 a.m."));
            Assert.Equal(new DateTime(2012, 5, 10, 12, 30, 0), Database.CreateDate("10/05/2012 12:30:00 p.m."));

            // A connection string of one instance leaves the shared one as it was.
            string compartida = Database.ConnectionString;
            new Database("Server=otro;Database=Facturas");
            Assert.Equal(compartida, Database.ConnectionString);
        }

        [Fact]
        public void Md5DeLaContrasenia()
        {
            // The digest comes back as 32 lowercase hexadecimal characters.
            Assert.Equal("5f933566e6a228758725650790720349", new Crypt().MD5("password"));
        }
    }
}
