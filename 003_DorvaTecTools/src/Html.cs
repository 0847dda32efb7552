using System.Text;

namespace DorvaTec.Tools
{
    /// <summary>
    /// Collects HTML text and resolves application-relative addresses ("~/...") against the
    /// application's base URL.
    /// </summary>
    public class Html
    {
        private readonly StringBuilder _html = new StringBuilder();
        private readonly bool _fragmento;
        private readonly string _baseUrl;

        /// <param name="fragmento">True for a piece of a page; false wraps what was written in a whole document.</param>
        /// <param name="baseUrl">URL de la aplicacion</param>
        public Html(bool fragmento, string baseUrl)
        {
            _fragmento = fragmento;
            _baseUrl = Database.NotNull(baseUrl).TrimEnd('/');
        }

        public void Write(string texto)
        {
            _html.Append(texto);
        }

        /// <summary>
        /// "~/rh/" with the base URL "http://server/app" gives "http://server/app/rh/"; other
        /// addresses are returned as they are.
        /// </summary>
        public string MakeUrl(string url)
        {
            return url.StartsWith("~") ? _baseUrl + url.Substring(1) : url;
        }

        public override string ToString()
        {
            return _fragmento ? _html.ToString() : "<html><body>" + _html + "</body></html>";
        }
    }
}
