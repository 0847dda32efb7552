using System;
using System.Text;
using System.Collections;
using System.Text.RegularExpressions;
using System.Data;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Collections.Generic;

namespace DorvaTec.Tools
{
    /// <summary>
    /// Esta es la totalidad de los atributos con los que se cuenta en el sistema
    /// </summary>
    public class UserInfo
    {
        /// <summary>
        /// ID
        /// </summary>
        public const string cID = "pkUsuario";
        /// <summary>
        /// UsuarioPadre
        /// </summary>
        public const string cUsuarioPadre = "fkUsuarioPadre";
        /// <summary>
        /// Puesto
        /// </summary>
        public const string cPuesto = "fkPuesto";
        /// <summary>
        /// EstaActivo
        /// </summary>
        public const string cEstaActivo = "EstaActivo";
        /// <summary>
        /// TieneFoto
        /// </summary>
        public const string cTieneFoto = "TieneFoto";
        /// <summary>
        /// Grupo
        /// </summary>
        public const string cGrupo = "fkGrupo";
        /// <summary>
        /// ApellidoPaterno
        /// </summary>
        public const string cApellidoPaterno = "ApellidoPaterno";
        /// <summary>
        /// ApellidoMaterno
        /// </summary>
        public const string cApellidoMaterno = "ApellidoMaterno";
        /// <summary>
        /// Nombre
        /// </summary>
        public const string cNombre = "Nombre";
        /// <summary>
        /// Iniciales
        /// </summary>
        public const string cIniciales = "Iniciales";
        /// <summary>
        /// Lugar
        /// </summary>
        public const string cLugar = "Lugar";
        /// <summary>
        /// Telefono
        /// </summary>
        public const string cTelefono = "Telefono";
        /// <summary>
        /// Celular
        /// </summary>
        public const string cCelular = "Celular";
        /// <summary>
        /// Extension
        /// </summary>
        public const string cExtension = "Extension";
        /// <summary>
        /// Red
        /// </summary>
        public const string cRed = "Red";
        /// <summary>
        /// FechaNacimiento
        /// </summary>
        public const string cFechaNacimiento = "FechaNacimiento";
        /// <summary>
        /// Email
        /// </summary>
        public const string cEmail = "Email";
        /// <summary>
        /// Foto
        /// </summary>
        public const string cFoto = "Foto";
        /// <summary>
        /// RFC
        /// </summary>
        public const string cRFC = "RFC";
        /// <summary>
        /// CURP
        /// </summary>
        public const string cCURP = "CURP";
        /// <summary>
        /// IMSS
        /// </summary>
        public const string cIMSS = "IMSS";
        /// <summary>
        /// FondoAhorro
        /// </summary>
        public const string cFondoAhorro = "FondoAhorro";
        /// <summary>
        /// Despensa
        /// </summary>
        public const string cDespensa = "Despensa";
        /// <summary>
        /// Vacaciones
        /// </summary>
        public const string cVacaciones = "Vacaciones";
        /// <summary>
        /// Domicilio
        /// </summary>
        public const string cDomicilio = "Domicilio";
        /// <summary>
        /// Ciudad
        /// </summary>
        public const string cCiudad = "Ciudad";
        /// <summary>
        /// Estado
        /// </summary>
        public const string cEstado = "Estado";
        /// <summary>
        /// CP
        /// </summary>
        public const string cCP = "CP";
        /// <summary>
        /// EstadoCivil
        /// </summary>
        public const string cEstadoCivil = "EstadoCivil";
        /// <summary>
        /// Sexo
        /// </summary>
        public const string cSexo = "Sexo";
        /// <summary>
        /// Sueldo
        /// </summary>
        public const string cSueldo = "Sueldo";
        /// <summary>
        /// FechaIngreso
        /// </summary>
        public const string cFechaIngreso = "FechaIngreso";
        /// <summary>
        /// DescripcionPuesto
        /// </summary>
        public const string cDescripcionPuesto = "DescripcionPuesto";
        /// <summary>
        /// DescripcionGrupo
        /// </summary>
        public const string cDescripcionGrupo = "DescripcionGrupo";
        /// <summary>
        /// Clinica
        /// </summary>
        public const string cClinica = "fkClinica"; 
        /// <summary>
        /// Laboratorio
        /// </summary>
        public const string cLaboratorio = "fklaboratorio";
        /// <summary>
        /// MenuID
        /// </summary>
        public const string cMenuID = "pkMenu"; 
        /// <summary>
        /// MenuPadreID
        /// </summary>
        public const string cMenuPadreID = "fkMenuPadre";
        /// <summary>
        /// MenuAbueloID
        /// </summary>
        public const string cMenuAbueloID = "fkMenuAbuelo"; 
        /// <summary>
        /// MenuNombre
        /// </summary>
        public const string cMenuNombre = "Descripcion";
        /// <summary>
        /// MenuURL
        /// </summary>
        public const string cMenuURL = "URL";
        /// <summary>
        /// FullURL
        /// </summary>
        public const string cFullURL = "mURL";
        /// <summary>
        /// Abuelo URL
        /// </summary>
        public const string cMenuAbueloURL = "mAbueloURL";
        /// <summary>
        /// AttributeKeyCode
        /// </summary>
        public const string cAttributeKeyCode = "CodigoClave";

        /// <summary>
        /// ID
        /// </summary>
        public int ID;
        /// <summary>
        /// Usuario Padre
        /// </summary>
        public string UsuarioPadre;
        /// <summary>
        /// Puesto
        /// </summary>
        public string Puesto;
        /// <summary>
        /// EstaActivo
        /// </summary>
        public string EstaActivo;
        /// <summary>
        /// TieneFoto
        /// </summary>
        public string TieneFoto;
        /// <summary>
        /// Grupo
        /// </summary>
        public string Grupo;
        /// <summary>
        /// Apellido Paterno
        /// </summary>
        public string ApellidoPaterno;
        /// <summary>
        /// Apellido Materno
        /// </summary>
        public string ApellidoMaterno;
        /// <summary>
        /// Nombre
        /// </summary>
        public string Nombre;
        /// <summary>
        /// Iniciales
        /// </summary>
        public string Iniciales;
        /// <summary>
        /// Lugar
        /// </summary>
        public string Lugar;
        /// <summary>
        /// Telefono
        /// </summary>
        public string Telefono;
        /// <summary>
        /// Celular
        /// </summary>
        public string Celular;
        /// <summary>
        /// Extension
        /// </summary>
        public string Extension;
        /// <summary>
        /// Red
        /// </summary>
        public string Red;
        /// <summary>
        /// Fecha de nacimiento
        /// </summary>
        public string FechaNacimiento;
        /// <summary>
        /// Email
        /// </summary>
        public string Email;
        /// <summary>
        /// Foto
        /// </summary>
        public string Foto;
        /// <summary>
        /// RFC
        /// </summary>
        public string RFC;
        /// <summary>
        /// CURP
        /// </summary>
        public string CURP;
        /// <summary>
        /// IMSS
        /// </summary>
        public string IMSS;
        /// <summary>
        /// FondoAhorro
        /// </summary>
        public string FondoAhorro;
        /// <summary>
        /// Despensa
        /// </summary>
        public string Despensa;
        /// <summary>
        /// Vacaciones
        /// </summary>
        public string Vacaciones;
        /// <summary>
        /// Domicilio
        /// </summary>
        public string Domicilio;
        /// <summary>
        /// Ciudad
        /// </summary>
        public string Ciudad;
        /// <summary>
        /// Estado
        /// </summary>
        public string Estado;
        /// <summary>
        /// CP
        /// </summary>
        public string CP;
        /// <summary>
        /// EstadoCivil
        /// </summary>
        public string EstadoCivil;
        /// <summary>
        /// Sexo
        /// </summary>
        public string Sexo;
        /// <summary>
        /// Sueldo
        /// </summary>
        public string Sueldo;
        /// <summary>
        /// FechaIngreso
        /// </summary>
        public string FechaIngreso;
        /// <summary>
        /// Descripcion Puesto
        /// </summary>
        public string DescripcionPuesto;
        /// <summary>
        /// Descripcion Grupo
        /// </summary>
        public string DescripcionGrupo;
        /// <summary>
        /// Clinica
        /// </summary>
        public string Clinica;
        /// <summary>
        /// Laboratorio
        /// </summary>
        public string Laboratorio;
        private ArrayList _attributes;
        private ArrayList _applications;
        private string _baseUrl;
        /// <summary>
        /// Holds the user's own ID plus all descendant user IDs, stored as strings so they can be
        /// joined straight into the NOT IN list.
        /// </summary>
        private List<String> _hijosNoDeseados = new List<String>();

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="id">ID</param>
        /// <param name="baseUrl">URL de la aplicacion</param>
        public UserInfo(int id, string baseUrl)
        {
            Database d = new Database();
            _baseUrl = baseUrl;
            DataRowView view;
            try
            {
                view = d.GetRowView("SELECT *,ip.Descripcion as DescripcionPuesto, ig.Descripcion as DescripcionGrupo FROM int_usuario iu inner join int_Puesto ip on ip.pkPuesto = iu.fkPuesto inner join int_Grupo ig on ig.pkGrupo = iu.fkGrupo where iu.pkUsuario = " + id.ToString());
            }
            catch (DotNetException x)
            {
                // Only the message is carried over to the new exception.
                throw new DotNetException(x.Message);
            }
            // Usuario invalido
            if (view == null)
            {
                // An unknown ID leaves every field at its default: ID stays 0, the menu and access
                // lists stay null, and hasAnyAccess, hasAccess and hasApp all return false.
                return;
            }
            ID = Convert.ToInt32(Database.NotNull(view[UserInfo.cID]));
            UsuarioPadre = Database.NotNull(view[UserInfo.cUsuarioPadre]);
            Puesto = Database.NotNull(view[UserInfo.cPuesto]);
            EstaActivo = Database.NotNull(view[UserInfo.cEstaActivo]);
            TieneFoto = Database.NotNull(view[UserInfo.cTieneFoto]);
            Grupo = Database.NotNull(view[UserInfo.cGrupo]);
            ApellidoPaterno = Database.NotNull(view[UserInfo.cApellidoPaterno]);
            ApellidoMaterno = Database.NotNull(view[UserInfo.cApellidoMaterno]);
            Nombre = Database.NotNull(view[UserInfo.cNombre]);
            Iniciales = Database.NotNull(view[UserInfo.cIniciales]);
            Lugar = Database.NotNull(view[UserInfo.cLugar]);
            Telefono = Database.NotNull(view[UserInfo.cTelefono]);
            Celular = Database.NotNull(view[UserInfo.cCelular]);
            Extension = Database.NotNull(view[UserInfo.cExtension]);
            Red = Database.NotNull(view[UserInfo.cRed]);
            FechaNacimiento = Format.Fecha(view[UserInfo.cFechaNacimiento]);
            Email = Database.NotNull(view[UserInfo.cEmail]);
            Foto = Database.NotNull(view[UserInfo.cFoto]);
            RFC = Database.NotNull(view[UserInfo.cRFC]);
            CURP = Database.NotNull(view[UserInfo.cCURP]);
            IMSS = Database.NotNull(view[UserInfo.cIMSS]);
            FondoAhorro = Database.NotNull(view[UserInfo.cFondoAhorro]);
            Despensa = Database.NotNull(view[UserInfo.cDespensa]);
            Vacaciones = Database.NotNull(view[UserInfo.cUsuarioPadre]);
            Domicilio = Database.NotNull(view[UserInfo.cDomicilio]); ;
            Ciudad = Database.NotNull(view[UserInfo.cCiudad]);
            Estado = Database.NotNull(view[UserInfo.cEstado]);
            CP = Database.NotNull(view[UserInfo.cCP]);
            EstadoCivil = Database.NotNull(view[UserInfo.cEstadoCivil]);
            Sexo = Database.NotNull(view[UserInfo.cSexo]);
            Sueldo = Database.NotNull(view[UserInfo.cSueldo]);
            Vacaciones = Database.NotNull(view[UserInfo.cVacaciones]);
            FechaIngreso = Format.Fecha(view[UserInfo.cFechaIngreso]);
            DescripcionPuesto = Database.NotNull(view[UserInfo.cDescripcionPuesto]);
            DescripcionGrupo = Database.NotNull(view[UserInfo.cDescripcionGrupo]);
            // Both lists are loaded only after ID is set, because their queries filter on this.ID.
            InitializeAttributes();
            InitializeApplications();
        }
        /// <summary>
        /// Obtiene la lista de aplicaciones disponibles
        /// </summary>
        public string GetAppMenu(string selectedAppMenu)
        {
            Database d = new Database();
            Html html = new Html(true, _baseUrl);
            DataView table;
            StringBuilder sql = new StringBuilder();
            // The inner query takes each menu the user holds an attribute on, together with its
            // parent and grandparent. The outer query keeps only top-level menus, so a grant on
            // any deep item also exposes the application at its root.
            sql.Append("select distinct m.pkMenu,m.fkMenuPadre,m.Descripcion,m.URL,m.Orden from int_Menu m ");
            sql.Append("inner join (");
            sql.Append("select distinct m.pkMenu,mpadre.pkMenu as fkMenuPadre ,mabuelo.pkMenu as fkMenuAbuelo from int_Menu m ");
            sql.Append("left join int_Menu mpadre on mpadre.pkMenu = m.fkMenuPadre ");
            sql.Append("left join int_Menu mabuelo on mabuelo.pkMenu = mpadre.fkMenuPadre ");
            sql.Append("inner join int_Atributo a on a.fkMenu = m.pkMenu ");
            sql.Append("inner join int_UsuarioAtributo ua on ua.fkAtributo = a.pkAtributo ");
            sql.Append("WHERE ua.fkUsuario = " + this.ID.ToString() + " ");
            sql.Append(") as menu ON m.pkMenu = menu.pkMenu or m.pkMenu = menu.fkMenuPadre or m.pkMenu = menu.fkMenuAbuelo ");
            // Only top-level menus (those without a parent) count as applications.
            sql.Append("WHERE m.fkMenuPadre is null ");
            sql.Append("ORDER BY m.Orden ");
            try
            {
                table = d.GetView(sql.ToString());
            }
            catch (DotNetException x)
            {
                throw new DotNetException(x.Message);
            }
            html.Write("<ul>");
            foreach (DataRowView drv in table)
            {
                // The menu URL serves both as the CSS class of the item and as the link folder.
                html.Write("<li class=\"" + Database.NotNull(drv[UserInfo.cMenuURL]));
                // The active class is added only on an exact, case-sensitive match with
                // selectedAppMenu.
                if (Database.NotNull(drv[UserInfo.cMenuURL]) == selectedAppMenu)
                {
                    html.Write(" activo");
                }
                // Application links point at a folder, for example URL "rh" gives "~/rh/".
                html.Write("\" ><a href=\"" + html.MakeUrl("~/" + Database.NotNull(drv[UserInfo.cMenuURL]) + "/") + "\"><span>");
                html.Write(Database.NotNull(drv[UserInfo.cMenuNombre]) + "</span></a></li>");
            }
            html.Write("</ul>");
            return html.ToString();
        }
        /// <summary>
        /// Funcion que genera el menu 
        /// </summary>
        /// <returns>Menu</returns>
        public string GetMenu(string AppMenuUrl, string selectedMenu)
        {
            Database d = new Database();
            Html html = new Html(true, _baseUrl);
            DataTable table;
            StringBuilder sql = new StringBuilder();
            // A row reached only as the parent of a granted item gets an empty mURL. Such rows are
            // meant as headings rather than pages.
            sql.Append("select distinct m.*,menu.fkMenuAbuelo, menu.mabueloUrl, case when m.pkMenu = menu.fkMenuPadre then '' else menu.mURL end as mURL from int_Menu m ");
            sql.Append("inner join (");
            // Builds the full path from three levels. For example grandparent "rh", parent
            // "nomina" and item "recibos" give "/rh/nomina/recibos".
            sql.Append("select distinct m.pkMenu,mpadre.pkMenu as fkMenuPadre ,mabuelo.pkMenu as fkMenuAbuelo, '/' + mabuelo.URL + '/' + mpadre.URL + '/' + m.URL as mURL,  mabuelo.URL as mAbueloURL from int_Menu m ");
            sql.Append("left join int_Menu mpadre on mpadre.pkMenu = m.fkMenuPadre ");
            sql.Append("left join int_Menu mabuelo on mabuelo.pkMenu = mpadre.fkMenuPadre ");
            sql.Append("inner join int_Atributo a on a.fkMenu = m.pkMenu ");
            sql.Append("inner join int_UsuarioAtributo ua on ua.fkAtributo = a.pkAtributo ");
            sql.Append("WHERE ua.fkUsuario = " + this.ID.ToString() + " ");
            sql.Append(") as menu ON m.pkMenu = menu.pkMenu or m.pkMenu = menu.fkMenuPadre or m.pkMenu = menu.fkMenuAbuelo ");
            // Only visible, non-top-level items under the requested application are kept. Single
            // quotes in AppMenuUrl are doubled so the value stays inside the SQL literal.
            sql.Append("WHERE m.fkMenuPadre is not null and m.Mostrar = 1 and (menu.mabueloUrl = '" + Database.NotNull(AppMenuUrl).Replace("'", "''") + "')");
            // Ordering by parent first, then Orden, lets GenerateMenu write the siblings of each
            // branch in display order.
            sql.Append("ORDER BY m.fkMenuPadre, m.Orden,m.pkMenu ");
            try
            {
                table = d.GetTable(sql.ToString(),false);
            }
            catch (DotNetException x)
            {
                throw new DotNetException(x.Message);
            }
            if (table.Rows.Count > 0)
            {
                // The first row's grandparent ID is used as the root of the tree. Every row shares
                // it, because the query filters on a single grandparent URL.
                GenerateMenu(table, Convert.ToInt32(table.Rows[0][UserInfo.cMenuAbueloID]), html, selectedMenu);
            }
            return html.ToString();
        }

        /// <summary>
        /// This is recursive. Each call writes the children of padreId as one nested list, and
        /// writes nothing when there are none. The parent links must form a tree, because the
        /// recursion has no depth limit.
        /// </summary>
        private void GenerateMenu(DataTable dTable, int padreId, Html html, string selectedMenu)
        {
            DataView dvMenuItems = new DataView(dTable);
            // RowFilter uses DataView expression syntax, so the numeric ID is compared unquoted.
            dvMenuItems.RowFilter = "fkMenuPadre= " + padreId.ToString();
            if (dvMenuItems.Count <= 0)
            {
                return;
            }
            html.Write("<ul>");
            foreach (DataRowView drvMenuItem in dvMenuItems)
            {
                // Counts the children of this item. This decides whether the item is a link or
                // only a label.
                DataView dvTemp = new DataView(dTable);
                dvTemp.RowFilter = "fkMenuPadre= " + drvMenuItem[UserInfo.cMenuID]?.ToString();
                html.Write("<li");
                // Validamos si esta seleccionado o no para poder ponerle clase
                if(Database.NotNull(drvMenuItem[UserInfo.cMenuURL]) == selectedMenu)
                {
                    html.Write(" class=\"activo\"");
                }
                html.Write(">");           
                // Only leaf items get an anchor. Items with children are shown as plain text
                // holding a nested list. For example, mURL "/rh/nomina/recibos" becomes
                // "~/rh/nomina/recibos.aspx".
                if (dvTemp.Count <= 0)
                {
                    html.Write("<a href=\"" + html.MakeUrl("~" + Database.NotNull(drvMenuItem[UserInfo.cFullURL]) + ".aspx") + "\">");
                }
                html.Write("<span>" + Database.NotNull(drvMenuItem[UserInfo.cMenuNombre]) + "</span>");
                if (dvTemp.Count <= 0)
                {
                    html.Write("</a>");
                }
                // Descends into this item's children, placing them inside its li element.
                GenerateMenu(dTable, Convert.ToInt32(Database.NotNull(drvMenuItem[UserInfo.cMenuID])), html, selectedMenu);
                html.Write("</li>\n");
            }
            html.Write("</ul>");
        }
        /// <summary>
        /// Funcion que inicializa los atributos del usuario
        /// </summary>
        protected ArrayList InitializeAttributes()
        {
            Database d = new Database();
            DataView table;
            StringBuilder sql = new StringBuilder();
            _attributes = new ArrayList();
            sql.Append("select a.CodigoClave from int_UsuarioAtributo ua ");
            sql.Append("inner join int_Atributo a on a.pkAtributo = ua.fkAtributo ");
            sql.Append("WHERE ua.fkUsuario = " + this.ID.ToString());
            try
            {
                table = d.GetView(sql.ToString());
            }
            catch (DotNetException x)
            {
                throw new DotNetException(x.Message);
            }
            foreach (DataRowView drv in table)
            {
                // Key codes are trimmed so that hasAccess matches despite padding in the stored
                // value.
                _attributes.Add(Database.NotNull(drv[UserInfo.cAttributeKeyCode]).Trim());
            }
            return _attributes;
        }
        protected ArrayList InitializeApplications()
        {
            Database d = new Database();
            DataView table;
            StringBuilder sql = new StringBuilder();
            _applications = new ArrayList();
            sql.Append("select m.pkMenu,m.fkMenuPadre,m.Descripcion,m.URL from int_Menu m ");
            sql.Append("inner join (");
            sql.Append("select distinct m.pkMenu,mpadre.pkMenu as fkMenuPadre ,mabuelo.pkMenu as fkMenuAbuelo from int_Menu m ");
            sql.Append("left join int_Menu mpadre on mpadre.pkMenu = m.fkMenuPadre ");
            sql.Append("left join int_Menu mabuelo on mabuelo.pkMenu = mpadre.fkMenuPadre ");
            sql.Append("inner join int_Atributo a on a.fkMenu = m.pkMenu ");
            sql.Append("inner join int_UsuarioAtributo ua on ua.fkAtributo = a.pkAtributo ");
            sql.Append("WHERE ua.fkUsuario = " + this.ID.ToString() + " ");
            sql.Append(") as menu ON m.pkMenu = menu.pkMenu or m.pkMenu = menu.fkMenuPadre or m.pkMenu = menu.fkMenuAbuelo ");
            sql.Append("WHERE m.fkMenuPadre is null ");
            sql.Append("ORDER BY m.Orden ");
            try
            {
                table = d.GetView(sql.ToString());
            }
            catch (DotNetException x)
            {
                throw new DotNetException(x.Message);
            }
            foreach (DataRowView drv in table)
            {
                // Application URLs are trimmed for the same reason, so that hasApp can compare
                // them exactly.
                _applications.Add(Database.NotNull(drv[UserInfo.cMenuURL]).Trim());
            }
            return _applications;
        }
        /// <summary>
        /// Funcion para obtener los usuarios no hijos
        /// </summary>
        public DataView GetUsersNoChilds()
        {
            Database d = new Database();
            // Only active users are loaded, so descendants reached through an inactive user are
            // not followed.
            DataTable table = d.GetTable("SELECT u.pkUsuario, u.fkUsuarioPadre FROM int_Usuario u where u.EstaActivo = 1");
            // Cleared on every call so that results from an earlier call do not leak in.
            _hijosNoDeseados.Clear();
            // Always adds this.ID first, so the NOT IN list is never empty.
            LookForChilds(this.ID, table);
            // Returns active users outside this user's own subtree, excluding group 9, sorted by
            // full name. Null name parts become empty strings so the concatenation does not yield
            // NULL.
            return d.GetView("SELECT u.pkUsuario as ID,(isnull(u.Nombre,'') + ' ' + isnull(u.ApellidoPaterno,'') + ' ' + isnull(u.ApellidoMaterno,'')) as NombreCompleto from int_Usuario u WHERE u.pkUsuario not in (" + string.Join(",",_hijosNoDeseados.ToArray()) + ") and fkGrupo<>9 AND u.EstaActivo = 1 ORDER BY NombreCompleto");
        }
        /// <summary>
        /// Metodo para buscar hijos del usuario
        /// </summary>
        /// <param name="user">Usuario</param>
        /// <param name="table">Tabla con usuarios</param>
        private void LookForChilds(int user, DataTable table)
        {
            // Buscamos padres e hijos
            DataView dv = new DataView(table);
            dv.RowFilter = "fkUsuarioPadre = " + user.ToString();
            // The Contains check keeps each ID once even when a user is reached more than once.
            if (!_hijosNoDeseados.Contains(user.ToString()))
            {                
                _hijosNoDeseados.Add(user.ToString());
            }
            foreach (DataRowView drv in dv)
            {
                // Follows each child down its own subtree.
                LookForChilds(Convert.ToInt32(drv[UserInfo.cID]), table);
            }
        }

        /// <summary>
        /// Funcion para saber si tiene acceso al sistema
        /// </summary>
        public bool hasAnyAccess()
        {
            // Having at least one attribute counts as access to the system.
            return (_attributes != null && _attributes.Count > 0);
        }
        /// <summary>
        /// Funcion para saber si tiene acceso al menu
        /// </summary>
        /// <param name="keyCode">Clave del atributo</param>
        public bool hasAccess(string keyCode)
        {
            if (_attributes == null)
            {
                return false;
            }
            // The match is exact and case-sensitive against the trimmed key codes.
            return _attributes.Contains(keyCode);
        }
        /// <summary>
        /// Funcion para saber si tiene acceso a la aplicacion (Modulo)
        /// </summary>
        /// <param name="appURL">Aplicacion</param>
        public bool hasApp(string appURL)
        {
            if (_applications == null)
            {
                return false;
            }
            // The match is exact and case-sensitive against the trimmed top-level menu URLs.
            return _applications.Contains(appURL);
        }
    }
    /// <summary>
    /// Validacion de datos
    /// </summary>
    public class Validation
    {
        /// <summary>
        /// Tipo de Valiacion
        /// </summary>
        public enum ValidTypeEnum
        { 
            /// <summary>
            /// Email
            /// </summary>
            Email, 
            /// <summary>
            /// Palabras
            /// </summary>
            Words, 
            /// <summary>
            /// Telefono
            /// </summary>
            Telephone, 
            /// <summary>
            /// Dinero
            /// </summary>
            Money, 
            /// <summary>
            /// Fecha
            /// </summary>
            Date, 
            /// <summary>
            /// Decimal
            /// </summary>
            Decimal, 
            /// <summary>
            /// Numerico
            /// </summary>
            Numeric, 
            /// <summary>
            /// Alfanumerico
            /// </summary>
            AlphaNumeric, 
            /// <summary>
            /// Alfabetico
            /// </summary>
            Alpha, 
            /// <summary>
            /// Fecha y Hora
            /// </summary>
            DateTime,
            /// <summary>
            /// RFC
            /// </summary>
            Rfc,
            /// <summary>
            /// Vocal
            /// </summary>
            Vocal,
            /// <summary>
            /// Letra
            /// </summary>
            ABC,
            /// <summary>
            /// Numero
            /// </summary>
            Numero,
            /// <summary>
            /// Hora
            /// </summary>
            Hora,
            ///<summary>
            /// Día de la semana
            /// </summary>
            DiaSemana,
            ///<summary>
            /// Horario
            /// </summary> 
            Horario
        };
        private string _openError = "<ul class=\"error\">";
        private string _closeError = "</ul>";
        /// <summary>
        /// Stores one li line per error. The surrounding ul is added only by GetErrors.
        /// </summary>
        private StringBuilder _errors = new StringBuilder();

        /// <summary>
        /// Comprueba si un control contiene un error de validacion
        /// </summary>
        public bool ErrorExist()
        {
            // True once AddError has been called with anything, because GetErrors returns empty
            // only when nothing was added.
            return GetErrors() != string.Empty;
        }

        /// <summary>
        /// Valida un tipo de dato.
        /// </summary>
        /// <param name="validType">Tipo de dato</param>
        /// <param name="validString">Valor de Entrada</param>
        public static bool IsValid(ValidTypeEnum validType, string validString)
        {
            return IsValid(validType, validString, false);
        }

        /// <summary>
        /// Valida un tipo de dato.
        /// </summary>
        /// <param name="validType">Tipo de dato</param>
        /// <param name="validString">Valor de Entrada</param>
        /// <param name="canBeEmpty">TRUE Puede ser vacio. FALSE no puede ser vacio</param>
        public static bool IsValid(ValidTypeEnum validType, string validString, bool canBeEmpty)
        {
            string p = string.Empty;

            // Database.NotNull turns null into an empty string before matching.
            validString = Database.NotNull(validString);
            switch (validType)
            {
                case ValidTypeEnum.Email:
                    p = "^[a-zA-Z][\\w\\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\\w\\.-]*[a-zA-Z0-9]\\.[a-zA-Z][a-zA-Z\\.]*[a-zA-Z]$";
                    break;
                case ValidTypeEnum.Words:
                    // Allows Spanish accented letters, ñ, digits, spaces and a small set of
                    // punctuation marks.
                    p = "^[áéíóúüÁÉÍÓÚÜÑña-zA-Z0-9 _\\-\\.\\,\\(\\)\\?]+$";
                    break;
                case ValidTypeEnum.Telephone:
                    // For example "(55) 1234-5678" passes, as does "55 1234 5678 ext12".
                    p = "^((\\+\\d{1,3}(-| )?\\(?\\d\\)?(-| )?\\d{1,3})|(\\(?\\d{2,3}\\)?))(-| )?(\\d{3,4})(-| )?(\\d{4})(( x| ext)\\d{1,5}){0,1}$";
                    break;
                case ValidTypeEnum.Money:
                    p = "^\\-?\\$?[0-9,]*[0-9]+(\\.[0-9]+)?$";
                    break;
                case ValidTypeEnum.Date:
                    // Checks shape only, not real ranges: "5/7/2014" passes, and so does
                    // "39/19/2999".
                    p = "^[0-3]?[0-9]{0,1}/[0-1]?[0-9]{0,1}/[1-2]?[0-9]{3}$";
                    break;
                case ValidTypeEnum.Decimal:
                    // The fraction part may be empty, so "12." passes.
                    p = "^-?[0-9]+(\\.[0-9]*)?$";
                    break;
                case ValidTypeEnum.Numeric:
                    p = "^-?[0-9]+$";
                    break;
                case ValidTypeEnum.AlphaNumeric:
                    p = "^[a-zA-Z0-9]+$";
                    break;
                case ValidTypeEnum.Alpha:
                    p = "^[a-zA-Z]+$";
                    break;
                case ValidTypeEnum.DateTime:
                    // Day/month/year followed by time, where the seconds and an a.m./p.m. suffix
                    // are optional. For example "5/7/2014 9:30:00 p.m." passes.
                    p = "^([0-3]?[0-9]{0,1})/([0-1]?[0-9])/([1-2][0-9]{3}) ([0-2]?[0-9]):([0-5]?[0-9]):?([0-5]?[0-9]?) ?([aA]\\.[mM]\\.|[pP]\\.[mM]\\.)?$";
                    break;
                case ValidTypeEnum.Rfc:
                    p = "^[A-Z]{4}[0-9]{6}[A-Z]{2}[0-9]*$";
                    break;
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
                case ValidTypeEnum.Vocal:
                    // Each single-character case accepts exactly one character.
                    p = "^[aeiouAEIOU]$";
                    break;
                case ValidTypeEnum.ABC:
                    p = "^[a-zA-Z]$";
                    break;
                case ValidTypeEnum.Numero:
                    p = "^[0-9]$";
                    break;
                case ValidTypeEnum.Hora:
                    // The hour runs from 1 to 23 and the minutes from 00 to 59.
                    p = "^([1-9]|1[0-9]|2[0-3]):([0-5][0-9])$";
                    break;
                case ValidTypeEnum.DiaSemana:
                    // Days are numbered 1 to 7, written as a range or a list. For example "1-5"
                    // and "1,3,5" both pass.
                    p = "^-?[1-7]+(\\-[1-7]*)?(\\,[1-7]*)*$";
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
                    break;
                case ValidTypeEnum.Horario:
                    // One time, a range, or a comma list of times. For example "8:00-17:30" and
                    // "9:00,13:00" both pass.
                    p = "^(0?[1-9]|1\\d|2[0-3]):([0-5]\\d)((-(0?[1-9]|1\\d|2[0-3]):([0-5]\\d))?|(,(0?[1-9]|1\\d|2[0-3]):([0-5]\\d))*)$";
                    break;
            }//switch {

            // An enum value with no case leaves p empty. An empty pattern matches any input.
            Regex r = new Regex(p);

            // The empty check comes after NotNull, so with canBeEmpty set, a null input also
            // passes.
            if (canBeEmpty && validString == string.Empty)
                return true;

            return r.IsMatch(validString);
        }

        /// <summary>
        /// Vocales
        /// </summary>
        /// <param name="s">String</param>
        /// <param name="canBeEmpty">Puede esta vacio</param>
        [Obsolete]
        public bool IsVocal(string s, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.Vocal, s, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }

        /// <summary>
        /// Letras
        /// </summary>
        /// <param name="s">String</param>
        /// <param name="canBeEmpty">Puede estar vacio</param>
        [Obsolete]
        public bool IsABC(string s, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.ABC, s, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }

        /// <summary>
        /// Numero
        /// </summary>
        /// <param name="s">String</param>
        /// <param name="canBeEmpty">Puede estar vacio</param>
        [Obsolete]
        public bool IsNumero(string s, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.Numero, s, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }

        /// <summary>
        /// Verifica que el parametro s sea Alpabetico (Solo letras minusculas y/o Mayusculas)
        /// </summary>
        /// <param name="s">String</param>
        /// <param name="canBeEmpty">Puede estar vacio</param>
        [Obsolete]
        public bool IsAlpha(string s, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.Alpha, s, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }


        /// <summary>
        /// Verifica que el parametro s tenga un formato de RFC valido
        /// </summary>
        /// <param name="s">String</param>
        /// <param name="canBeEmpty">Puede estar vacio</param>
        [Obsolete]
        public bool IsRfc(string s, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.Rfc, s, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }

        /// <summary>
        /// Verifica que el parametro s sea Alfanumerico 
        /// (Letras minusculas y/o Mayusculas combinadas con Numeros (0-9))
        /// </summary>
        /// <param name="s">String</param>
        /// <param name="canBeEmpty">Puede estar vacio</param>
        [Obsolete]
        public bool IsAlphaNumeric(string s, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.AlphaNumeric, s, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }

        /// <summary>
        /// Verifica que el parametro s sea númerico (Enteros)
        /// </summary>
        /// <param name="s">String</param>
        /// <param name="canBeEmpty">Puede estar vacio</param>
        [Obsolete]
        public bool IsNumeric(string s, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.Numeric, s, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }

        /// <summary>
        /// Verifica que el parametro s sea un Decimal
        /// </summary>
        /// <param name="s">String</param>
        /// <param name="canBeEmpty">Puede estar vacio</param>
        [Obsolete]
        public bool IsDecimal(string s, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.Decimal, s, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }

        /// <summary>
        /// Verifica que el parametro s sea un numero Decimal con delimitador de 
        /// comas y punto. Ejemplo: -12,234,567.89
        /// </summary>
        /// <param name="s">String</param>
        /// <param name="canBeEmpty">Puede estar vacio</param>
        [Obsolete]
        public bool IsMoney(string s, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.Money, s, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }

        /// <summary>
        /// Verifica que el parametro s sea una palabra(s)
        /// </summary>
        /// <param name="s">String</param>
        /// <param name="canBeEmpty">Puede estar vacio</param>
        [Obsolete]
        public bool IsWords(string s, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.Words, s, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }

        /// <summary>
        /// Verifica que el parametro s sea una fecha valida con el formato dd/mm/yyyy
        /// </summary>
        /// <param name="date">Fecha a Validar</param>
        /// <param name="canBeEmpty">Puede estar vacia</param>
        [Obsolete]
        public bool IsDate(string date, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.Date, date, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }

        /// <summary>
        /// Verifica que el parametro s sea un Email valido
        /// </summary>
        /// <param name="email">Email a Validar</param>
        /// <param name="canBeEmpty">Puede estar vacio</param>
        [Obsolete]
        public bool IsEmail(string email, bool canBeEmpty)
        {
// ReSharper disable TemplateIsNotCompileTimeConstantProblem
            return IsValid(ValidTypeEnum.Email, email, canBeEmpty);
// ReSharper restore TemplateIsNotCompileTimeConstantProblem
        }

        /// <summary>
        /// Valida los datos de un control tipo texto por medio de una
        /// expresion En lenguaje .NET
        /// </summary>
        /// <param name="s">String</param>
        /// <param name="p">Patron</param>
        public bool Special(string s, string p, bool canBeEmpty)
        {
            try
            {
                Regex r = new Regex(p);
                // Unlike IsValid, a null s is not treated as empty here. Regex.IsMatch throws on
                // null, and that error is rethrown as DotNetException carrying the same message.
                if (canBeEmpty && s == string.Empty)
                    return true;
                return r.IsMatch(s);
            }
            catch (Exception e)
            {
                // Invalid patterns also end up here, since the Regex constructor throws on them.
                throw new DotNetException(e.Message);
            }
        }

        /// <summary>
        /// Regresa errores
        /// </summary>
        public string GetErrors()
        {
            // Returns an empty string when no errors exist, so callers can write the result to the
            // page without checking it first.
            if (_errors.ToString() == string.Empty)
                return string.Empty;
            return this._openError + _errors.ToString() + this._closeError;
        }
        /// <summary>
        /// Añade Errores
        /// </summary>
        /// <param name="field">Campo</param>
        /// <param name="error">Error</param>
        public void AddError(string field, string error)
        {
            try
            {
                // The field goes into the title attribute and the message into the item body, both
                // exactly as given.
                _errors.AppendLine("<li title=\"" + field + "\">" + error + "</li>");
            }
            catch (Exception e)
            {
                throw new DotNetException(e.Message);
            }
        }
    }//Validacion
    /// <summary>
    /// Los tipos de documentos HTMl
    /// </summary>
    public enum DocTypeEnum 
    { 
        /// <summary>
        /// HTML 4.01 Transitional
        /// </summary>
        Loose, 
        /// <summary>
        /// HTML 4.01 Strict
        /// </summary>
        Strict,
        /// <summary>
        /// XHTML 1.0 Transitional
        /// </summary>
        Transitional 
    };
    /// <summary>
    /// Las acciones de un formulario (Form)
    /// </summary>
    public enum ActionMethodEnum 
    { 
        /// <summary>
        /// Post
        /// </summary>
        Post, 
        /// <summary>
        /// Get
        /// </summary>
        Get 
    };
    /// <summary>
    /// El tipo de accion de un control Buton
    /// </summary>
    public enum ButonActionEnum 
    { 
        /// <summary>
        /// Enviar
        /// </summary>
        Submit, 
        /// <summary>
        /// Boton
        /// </summary>
        Button 
    };
    /// <summary>
    /// El tipo de lista
    /// </summary>
    public enum ListTypeEnum 
    { 
        /// <summary>
        /// Sin Orden
        /// </summary>
        Unordered, 
        /// <summary>
        /// Ordenado
        /// </summary>
        Ordered 
    };
    /// <summary>
    /// Formatos de fecha
    /// </summary>
    public enum FormatoFecha 
    { 
        /// <summary>
        /// El formato de una fecha con dd/MM/yyyy
        /// </summary>
        ddMMyyyySlash, 
        /// <summary>
        /// El formato de una fecha con MM/dd/yyyy
        /// </summary>
        MMddyyyySlash, 
        /// <summary>
        /// El formato de una fecha con yyyy-MM-dd
        /// </summary>
        SAT, 
        /// <summary>
        /// El formato de una fecha con dd/MM/yyyy HH:mm:ss
        /// </summary>
        ddMMyyyyHHmmssSlash,
        /// <summary>
        /// La fecha con el dia y el mes en palabras: jueves, 10 de mayo de 2012
        /// </summary>
        FechaCompleta,
        /// <summary>
        /// El formato de una fecha con yyyy-MM-ddTHH:mm:ss, sin zona horaria
        /// </summary>
        HHMMDDTimeSignNoHour
    };//FormatoFecha 
}
