using System;
using System.Collections;
using System.Collections.Specialized;
using System.Data;
using System.Diagnostics;
using System.Net;
using System.Windows.Forms;

namespace DorvaTec.Tools {
    /// <summary>
    /// Form helpers. Controls are linked to DataRow columns by their Tag string, which must equal
    /// the column name; reading the row back ignores case.
    /// </summary>
    public static class Misc {
        # region Controls

        /// <summary>
        ///     Retorna un NameValueCollection con todos los elementos de control que contengan un TAG.
        /// </summary>
        /// <param name="controls">Control a enumerar</param>
        /// <returns>Returna un NameValueCollection con el TAG y Text</returns>
        public static NameValueCollection GetNameValueCollection(Control.ControlCollection controls) {
            var tmp = new NameValueCollection();
            GetNameValueCollection(tmp, controls);
            return tmp;
        }

        /// <summary>
        ///     Agrega a la coleccion el TAG y el valor de cada control con TAG, de forma recursiva.
        /// </summary>
        /// <param name="datos">Coleccion donde se agregan los valores</param>
        /// <param name="controls">Control a enumerar</param>
        private static void GetNameValueCollection(NameValueCollection datos, Control.ControlCollection controls) {
            // Recursion runs before the container's own Tag is checked, so child values are added
            // to the collection ahead of their parent's.
            foreach (Control c in controls) {
                if (c.Controls.Count > 0) {
                    GetNameValueCollection(datos, c.Controls);
                }

                if (Database.NotNull(c.Tag) != String.Empty) {
                    if (c.Enabled) {
                        // Exact type comparison is used, so subclasses of CheckBox, ComboBox or
                        // DateTimePicker fall through to the plain Text branch.
                        if (c.GetType() == typeof(CheckBox)) {
                            datos.Add((String)c.Tag, ((CheckBox)c).Checked.ToString());
                        } else if (c.GetType() == typeof(ComboBox) && ((ComboBox)c).DataSource != null && ((ComboBox)c).SelectedValue != null) {
                            datos.Add((String)c.Tag, ((ComboBox)c).SelectedValue.ToString());
                        } else if (c.GetType() == typeof(DateTimePicker)) {
                            // This fixed format must be parseable by Database.CreateDate on the
                            // way back into the row.
                            datos.Add((String)c.Tag, ((DateTimePicker)c).Value.ToString("dd/MM/yyyy HH:mm:ss"));
                        } else {
                            // NameValueCollection.Add appends rather than replaces. Two controls
                            // with the same Tag produce a comma-joined value such as "a,b".
                            datos.Add((String)c.Tag, c.Text);
                        }
                    } else {
                        // A disabled control always contributes an empty string. For non-string
                        // columns this later becomes DBNull.
                        datos.Add((String)c.Tag, String.Empty);
                    }
                }
            }
        }

        /// <summary>
        ///     Fija los datos de un control Row Con de un Hashtable.
        /// </summary>
        /// <param name="row">
        ///     Row del control a fijar.
        ///     En el Hashtable irán los datos a fijar.
        ///     EL TIPO DE DATO EN EL HASHTABLE CON CONCUERDE CON EL TIPO DE DATO DEL ROW,
        ///     SE NOTIFICARA DE ESTA SITUACION UN ARGUMENTEXCEPTION.
        /// </param>
        /// <param name="input">Propiedad donde irán los datos a insertar.</param>
        public static void SetDataRowFromNameValueCollection(DataRow row, NameValueCollection input) {
            // Every input key is compared against every column, case-insensitively. Keys with no
            // matching column are ignored.
            DataTable dt = row.Table;
            foreach (String key in input.AllKeys) {
                foreach (DataColumn dc in dt.Columns) {
                    if (dc.ColumnName.ToLower() == key.ToLower()) {
                        try {
                            if (dt.Columns[dc.ColumnName].DataType == typeof(String)) {
                                // String columns take the value as is, including an empty string,
                                // and are never set to DBNull.
                                row[dc.ColumnName] = input[key];
                            } else {
                                if (input[key].Length > 0) {

                                    #region Booleanos

                                    if (dt.Columns[dc.ColumnName].DataType == typeof(Boolean)) {
                                        // Any value other than the exact text "False" stores true,
                                        // including "false" and "0".
                                        row[dc.ColumnName] = input[key] != "False";
                                    }

                                    #endregion

                                    #region Darte And Time

                                    if (dt.Columns[dc.ColumnName].DataType == typeof(DateTime)) {
                                        if (Validation.IsValid(Validation.ValidTypeEnum.DateTime, input[key]) || Validation.IsValid(Validation.ValidTypeEnum.Date, input[key])) {
                                            row[dc.ColumnName] = Database.CreateDate(input[key]);
                                        } else { throw new DotNetException(input[key] + " no es una fecha y/u hora valida para el campo " + dc.ColumnName); }
                                    }

                                    #endregion

                                    #region Money

                                    if (dt.Columns[dc.ColumnName].DataType == typeof(Decimal)) {
                                        if (Validation.IsValid(Validation.ValidTypeEnum.Money, input[key])) {
                                            row[dc.ColumnName] = Database.CleanMoney(input[key]);
                                        } else { throw new DotNetException(input[key] + " no es un numero decimal valido para el campo " + dc.ColumnName + "."); }
                                    }

                                    #endregion

                                    #region Integer

                                    // Int16 and Int32 values that fail validation are silently
                                    // skipped and leave the column unchanged. Int64, Decimal and
                                    // DateTime throw instead. A valid number out of range throws
                                    // OverflowException, which is rewrapped below.
                                    if (dt.Columns[dc.ColumnName].DataType == typeof(Int16) && Validation.IsValid(Validation.ValidTypeEnum.Numeric, input[key])) {
                                        row[dc.ColumnName] = Convert.ToInt16(input[key]);
                                    }
                                    if (dt.Columns[dc.ColumnName].DataType == typeof(Int32) && Validation.IsValid(Validation.ValidTypeEnum.Numeric, input[key])) {
                                        row[dc.ColumnName] = Convert.ToInt32(input[key]);
                                    }

                                    #endregion

                                    #region Long

                                    if (dt.Columns[dc.ColumnName].DataType == typeof(Int64)) {
                                        if (Validation.IsValid(Validation.ValidTypeEnum.Numeric, input[key])) {
                                            row[dc.ColumnName] = Convert.ToInt64(input[key]);
                                        } else { throw new DotNetException(input[key] + " no es un numero natural valido para el campo " + dc.ColumnName + "."); }
                                    }

                                    #endregion
                                } else {
                                    // An empty value clears any non-string column to DBNull. A
                                    // Boolean column, for example, becomes null rather than false.
                                    row[dc.ColumnName] = DBNull.Value;
                                }
                            }
                        } catch (InvalidCastException E) {
                            // The second catch also rewraps the DotNetException thrown by the
                            // validation branches above, keeping only its message.
                            throw new DotNetException(
                                "I could not make the casting for " + dt.Columns[dc.ColumnName].DataType + ". " + E.Message);
                        } catch (Exception E) {
                            throw new DotNetException(E.Message);
                        }
                    }
                }
            }
        }

        /// <summary>
        ///     Fija informacion en la DataRowView con la que se teclea en las formas
        /// </summary>
        /// <param name="datos">Row a llenar</param>
        /// <param name="controls">Controles con los datos</param>
        public static void SetFormDataRow(DataRow datos, Control.ControlCollection controls) {
            // Reads the tagged controls and writes them into the row, so the row receives only
            // columns whose Tag matches.
            SetDataRowFromNameValueCollection(datos, GetNameValueCollection(controls));
        }

        /// <summary>
        ///     Fija los datos contenidos en un DataRow.
        ///     Los DataRow utilizados en los Binding Manager son DataRowView's.
        /// </summary>
        /// <param name="datos">Datos a contener dentro del form</param>
        /// <param name="controls">Control donde se escribiran los datos</param>
        public static void SetFormCollection(DataRow datos, Control.ControlCollection controls) {
            // The row is shown through its own DataRowView in a view of its table.
            foreach (DataRowView fila in new DataView(datos.Table))
                if (fila.Row == datos)
                    SetFormCollection(fila, controls);
        }

        /// <summary>
        ///     Fija los datos contenidos en un DataRow.
        ///     Los DataRow utilizados en los Binding Manager son DataRowView's.
        /// </summary>
        /// <param name="datos">Datos a contener dentro del form</param>
        /// <param name="controls">Control donde se escribiran los datos</param>
        public static void SetFormCollection(DataRowView datos, Control.ControlCollection controls) {
            foreach (Control c in controls) {
                // Grids and their children are skipped, so tagged cells inside a grid are never
                // overwritten.
                if (c.GetType() != typeof(DataGridView) && c.GetType() != typeof(DataGrid)) {
                    if (c.Controls.Count > 0) {
                        SetFormCollection(datos, c.Controls);
                    }
                    // The column check here is case-insensitive, like
                    // DataColumnCollection.Contains, so Tag case need not match.
                    if (c.Tag != null && c.Tag.ToString() != String.Empty && Database.NotNull(c.Tag) != String.Empty && datos.DataView.Table.Columns.Contains((String)c.Tag)) {
                        if (c.GetType() == typeof(CheckBox)) {
                            ((CheckBox)c).Checked = Database.NotNull(datos[(String)c.Tag]) == "True";
                        } else if (c.GetType() == typeof(ComboBox) && ((ComboBox)c).DataSource != null) {
                            ((ComboBox)c).SelectedValue = datos[(String)c.Tag];
                        } else if (c.GetType() == typeof(DateTimePicker)) {
                            // A null or empty value unchecks the picker and leaves its Value
                            // unchanged.
                            if (Database.NotNull(datos[(String)c.Tag]) != String.Empty) {
                                ((DateTimePicker)c).Checked = true;
                                ((DateTimePicker)c).Value = Convert.ToDateTime(Database.NotNull(datos[(String)c.Tag]));
                            } else {
                                ((DateTimePicker)c).Checked = false;
                            }
                        } else if (datos.DataView.Table.Columns[(String)c.Tag].DataType == typeof(Decimal)) {
                            // Decimal columns get currency formatting, while other types use their
                            // plain text form.
                            c.Text = Format.Currency(datos[(String)c.Tag]);
                        } else {
                            c.Text = Database.NotNull(datos[(String)c.Tag]);
                        }
                    }
                }
            }
        }
        # endregion

        #region Mensajes

        /// <summary>
        ///     Muestra un mensaje de información
        /// </summary>
        /// <param name="Mensaje">Texto del mensaje a desplegar</param>
        public static void MessageInfo(String Mensaje) {
            MessageBox.Show(Mensaje, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <summary>
        ///     Muestra un mensaje de advertencia
        /// </summary>
        /// <param name="Mensaje">Texto del mensaje a desplegar</param>
        public static void MessageWarn(String Mensaje) {
            MessageBox.Show(Mensaje, "Advertencia", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        /// <summary>
        ///     Muestra un mensaje de error
        /// </summary>
        /// <param name="Mensaje">Texto del mensaje a desplegar</param>
        public static void MessageError(String Mensaje) {
            // Only errors are logged. The other message kinds are shown without tracing.
            TraceLog.Write("MessageError: " + Mensaje);
            MessageBox.Show(Mensaje, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        ///     Muestra un mensaje de detenido
        /// </summary>
        /// <param name="Mensaje">Texto del mensaje a desplegar</param>
        public static void MessageStop(String Mensaje) {
            MessageBox.Show(Mensaje, "No se puede continuar", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
        # endregion

        /// <summary>
        ///     Finaliza la edicion actual del DataGridView
        /// </summary>
        /// <param name="dgv">DataGridView a generar el EndEdit()</param>
        public static void EndCurrentEdit(DataGridView dgv) {
            if (dgv != null) {
                // The edit is committed to the cell, then the grid, then the bound row. A clean
                // cell skips all three.
                if (dgv.IsCurrentCellDirty) {
                    dgv.CommitEdit(DataGridViewDataErrorContexts.Commit);
                    dgv.EndEdit();
                    ((CurrencyManager)dgv.BindingContext[dgv.DataSource]).EndCurrentEdit();
                }
            }
        }

        /// <summary>
        ///     Obtiene la direccion IP del cliente actual
        /// </summary>
        /// <returns>
        ///     Cadena de texto con la dirección IP del cliente actual
        /// </returns>
        public static string GetIPAddress() {
            try {
                IPAddress[] A = Dns.GetHostEntry(Dns.GetHostName()).AddressList;
                for (int k = 0; k < A.Length; k++) {
                    // Returns the first address in the list, which may be IPv6 or loopback
                    // depending on the host's resolution order.
                    return A[k].ToString();
                }
            } catch (Exception E) {
                Trace.TraceWarning("No puedo obtener la direccion IP. \n" + E.Message);
                return string.Empty;
            }
            return string.Empty;
        }

        /// <summary>
        ///     Asignacion de valores para comboboxes orientados copara ser utilizados como LOOKUP
        /// </summary>
        /// <param name="control">ComboBox a asignar con Lookup</param>
        /// <param name="ValorInterno">Nombre del campo que se quiere observar</param>
        /// <param name="ValorDesplegado">Nombre del campo que se quiere ver</param>
        public static void FijarValoresCombobox(Object control, String ValorInterno, String ValorDesplegado) {
            try {
                // Clearing DataSource before setting the members stops the control from rebinding
                // against the old source with new member names. The caller must assign DataSource
                // afterward. Other control types are ignored.
                if (control.GetType() == typeof(ComboBox)) {
                    ((ComboBox)control).SuspendLayout();
                    ((ComboBox)control).DataSource = null;
                    ((ComboBox)control).ValueMember = ValorInterno;
                    ((ComboBox)control).DisplayMember = ValorDesplegado;
                    ((ComboBox)control).ResumeLayout();
                } else if (control.GetType() == typeof(ToolStripComboBox)) {
                    ((ToolStripComboBox)control).ComboBox.DataSource = null;
                    ((ToolStripComboBox)control).ComboBox.ValueMember = ValorInterno;
                    ((ToolStripComboBox)control).ComboBox.DisplayMember = ValorDesplegado;
                } else if (control.GetType() == typeof(DataGridViewComboBoxColumn)) {
                    ((DataGridViewComboBoxColumn)control).DataSource = null;
                    ((DataGridViewComboBoxColumn)control).ValueMember = ValorInterno;
                    ((DataGridViewComboBoxColumn)control).DisplayMember = ValorDesplegado;
                }
            } catch (Exception E) {
                // Errors are shown to the user and traced rather than thrown.
                MessageBox.Show(E.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                Trace.TraceError(E.Message);
            }
        }

        /// <summary>
        ///     Agrega un nuevo elemento al combobox dado que el campo se pueda adicionar en el DataSource.
        /// </summary>
        /// <remarks>
        ///     El control ComboBox debe de tener un Bindable DataSource esperando el DataSource como una lista.
        /// </remarks>
        /// <param name="control">Combobox a utilizar</param>
        /// <param name="label">Texto a agregar</param>
        public static void AgregarNuevoElementoComboBox(ComboBox control, String label) {
            DataRow nuevoRenglon;
            // The method expects an IList DataSource. A null or non-list source throws before the
            // try block.
            var controlDataSource = (IList)control.DataSource;
            if (controlDataSource.Count == 0) {
                return;
            }

            try {
                // Only DataRowView or DataRow lists are handled. Other element types add nothing
                // but still move the selection.
                switch (controlDataSource[0].GetType().ToString()) {
                    case "System.Data.DataRowView": {
                            DataTable dt = ((DataRowView)controlDataSource[0]).DataView.Table;
                            nuevoRenglon = dt.NewRow();
                            nuevoRenglon[control.DisplayMember] = label;
                            // Only DisplayMember is filled, so ValueMember stays null. Columns
                            // that do not allow null make Add throw, and the exception is
                            // swallowed below.
                            dt.Rows.Add(nuevoRenglon);
                            break;
                        }
                    case "System.Data.DataRow": {
                            DataTable dt = ((DataRow)controlDataSource[0]).Table;
                            nuevoRenglon = dt.NewRow();
                            nuevoRenglon[control.DisplayMember] = label;
                            dt.Rows.Add(nuevoRenglon);
                            break;
                        }
                }

                // Index 0 is selected, not the new row. The new row may land elsewhere depending
                // on the view's sort.
                control.SelectedIndex = 0;
            } catch (Exception E) {
                Trace.Write(E.Message);
            }
        }

        public static string SafeSqlLiteral(string inputSQL) {
            // Doubling single quotes only escapes text placed inside a quoted literal. Null input
            // throws.
            return inputSQL.Replace("'", "''");
        }
    }
}
