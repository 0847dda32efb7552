/*
 * Looks up strings from a ResourceManager over a resource base name in an assembly; Get returns an
 * empty string and writes a trace warning when the manager couldn't be built or a lookup throws.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Resources;

namespace DorvaTec.Tools
{
    public class Localization
    {
        private ResourceManager resourceManager;
        
        public Localization(string resourceBaseName, Assembly assembly)
        {
            try{
                resourceManager = new ResourceManager(resourceBaseName, assembly);
            }
            catch(Exception e)
            {
                Trace.TraceWarning(e.Message);
            }
        }
        
        /// <summary>
        /// Regresa el valor mapeado de la llave
        /// </summary>
        public string Get(string key)
        {
            string resultado;
            
            if(resourceManager != null)
            {
                try{
                    // GetString gives null rather than throwing for a missing key, so null can
                    // come back; the catch covers lookups that throw.
                    resultado = resourceManager.GetString(key);                        
                }
                catch(Exception e)
                {
                    Trace.TraceWarning("No se encontro " + key + " en " + resourceManager.BaseName + " \n" + e.Message);
                    resultado = string.Empty;
                }
            }
            else
            {
                return string.Empty;
            }
            
            return resultado;
        }
    }
}
