/*
 * Builds the HTML navigation menu for one user and module from the rows returned by the sp_GetMenu
 * stored procedure. Title rows (esTitulo = 1) become top-level list items, each with a nested list
 * of its child rows. Children are matched by fkSeccionSistemaId.
 */
using System;
using System.Data;
using System.Linq;

namespace CFD
{
    public class Menu
    {
        public Menu() { }
        
        public string GetMenu(int usuarioId, int intModulo)
        {
            string output = "";            
            var instancia = new DorvaTec.Tools.Database();
            var dt = new DataTable();
            var dt_Vistas = new DataTable();
            var parametros = new System.Collections.Hashtable();
            parametros.Add("@PkUsuarioId", usuarioId);
            parametros.Add("@PkModuloId", intModulo);
            dt = instancia.GetProcedure("sp_GetMenu", parametros);

            var rows = dt.Select("esTitulo = 1");
            output += "<ul>";
            foreach (var row in rows)
            {
                // Children are the non-title rows that share this title's fkSeccionSistemaId.
                var rows_child = dt.Select("esTitulo = 0 AND fkSeccionSistemaId = " + row["fkSeccionSistemaId"]);
                if (rows_child.Count() > 0)
                {
                    output += ("<li><a href='" + row["UrlLectura"] + "'>" + row["Nombre"] + "</a>");
                    output += "<ul>";
                    foreach (var row_child in rows_child)
                    {
                        output += ("<li><a href='" + row_child["UrlLectura"] + "'>" + row_child["Nombre"] + "</a></li>");
                    }
                    output += "</ul>";
                    output += "</li>";
                }
                else if(Convert.ToBoolean(row["mostrarSiempre"])){
                    // A title with no children is written only when its mostrarSiempre flag is
                    // true; otherwise it is left out.
                    output += ("<li><a href='" + row["UrlLectura"] + "'>" + row["Nombre"] + "</a>");
                    output += "</li>";
                }
            }
            // If there are no title rows, the result is "<ul></ul>".
            output += "</ul>";
            return output;
        }
    }
}
