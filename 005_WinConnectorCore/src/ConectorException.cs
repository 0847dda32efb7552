namespace WinConnector.Core
{
    /// <summary>
    /// An error of the connector's settings or work that concerns no file.
    /// </summary>
    public class ConectorException : ErroresException
    {
        public ConectorException(string mensaje, string codigo) : base(mensaje, null)
        {
            Codigo = codigo;
        }
    }
}
