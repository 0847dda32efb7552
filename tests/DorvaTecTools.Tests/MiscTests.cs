/*
 * Fills WinForms controls from a DataRow and writes them back, matching each control's Tag to a
 * column name. The controls sit on a form, some inside a nested panel. The test checks text, check
 * box, currency and date values in both directions and confirms that unparseable money text raises
 * DotNetException.
 */
using System;
using System.Data;
using System.Windows.Forms;
using DorvaTec.Tools;
using Xunit;

namespace DorvaTecTools.Tests
{
    /// <summary>
    /// Real WinForms controls: these need an X display (xvfb-run).
    /// </summary>
    public class MiscTests
    {
        [Fact]
        public void FormularioYRenglonSeLlenanUnoAOtro()
        {
            var tabla = new DataTable();
            tabla.Columns.Add("Nombre", typeof(string));
            tabla.Columns.Add("Activo", typeof(bool));
            tabla.Columns.Add("Importe", typeof(decimal));
            tabla.Columns.Add("Alta", typeof(DateTime));
            // A second row is added first so the test shows the given row is used, not the first
            // one in the table.
            tabla.Rows.Add("Otro cliente", false, 1m, new DateTime(2011, 1, 1));
            DataRow renglon = tabla.Rows.Add("Cliente Uno", true, 1500.25m, new DateTime(2012, 5, 10));
            using (var forma = new Form())
            {
                var panel = new Panel();
                var nombre = new TextBox { Tag = "Nombre" };
                var activo = new CheckBox { Tag = "Activo" };
                var importe = new TextBox { Tag = "Importe" };
                var alta = new DateTimePicker { Tag = "Alta", ShowCheckBox = true };
                // Three controls sit in a panel and the date picker sits directly on the form, so
                // the fill has to walk nested control collections.
                panel.Controls.AddRange(new Control[] { nombre, activo, importe });
                forma.Controls.AddRange(new Control[] { panel, alta });

                Misc.SetFormCollection(renglon, forma.Controls);

                Assert.Equal("Cliente Uno", nombre.Text);
                Assert.True(activo.Checked);
                // Money columns are shown as currency text with a dollar sign and thousands
                // separators.
                Assert.Equal("$1,500.25", importe.Text);
                Assert.Equal(new DateTime(2012, 5, 10), alta.Value.Date);

                nombre.Text = "Cliente Dos";
                activo.Checked = false;
                // Writing back parses the currency text, so 2,000.50 is stored as the decimal
                // 2000.50.
                importe.Text = "$2,000.50";
                Misc.SetFormDataRow(renglon, forma.Controls);

                Assert.Equal("Cliente Dos", renglon["Nombre"]);
                Assert.Equal(false, renglon["Activo"]);
                Assert.Equal(2000.50m, renglon["Importe"]);
                // The date picker was not changed, so the Alta column keeps the date it was filled
                // with.
                Assert.Equal(new DateTime(2012, 5, 10), renglon["Alta"]);

                importe.Text = "dos mil";
                // Text that cannot be read as money raises DotNetException instead of writing a
                // value.
                Assert.Throws<DotNetException>(() => Misc.SetFormDataRow(renglon, forma.Controls));
            }
        }
    }
}
