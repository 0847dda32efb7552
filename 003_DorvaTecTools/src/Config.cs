using System.Configuration;

namespace DorvaTec.Tools
{
    /// <summary>
    /// Reads the application's configuration file: appSettings values and connection strings.
    /// </summary>
    public class Config
    {
        /// <summary>
        /// The appSettings value under key, or null when the key is missing.
        /// </summary>
        public string Get(string key)
        {
            return ConfigurationManager.AppSettings[key];
        }

        /// <summary>
        /// The connection string under name, or an empty string when there is none.
        /// </summary>
        public string GetConnectionString(string name)
        {
            ConnectionStringSettings settings = ConfigurationManager.ConnectionStrings[name];
            return settings == null ? string.Empty : settings.ConnectionString;
        }
    }
}
