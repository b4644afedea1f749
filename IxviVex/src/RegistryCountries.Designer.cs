namespace IxviVex
{
    using System;

    /// <summary>
    ///  Some strongly-typed resource class, for looking up localised strings, etc.
    /// </summary>
    internal class RegistryCountries
    {
        // Resource manager used to lookup localised country names
        private static global::System.Resources.ResourceManager resourceManager;
        
        private static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((resourceManager == null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager(typeof(RegistryCountries));
                    temp.IgnoreCase = true;
                    resourceManager = temp;
                }
                return resourceManager;
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Localised Country Name.
        /// </summary>
        internal static string GetResourcedName(string key, string name) {
            string sRes = string.Empty;
            try { 
                sRes = ResourceManager.GetString(key); 
            }
            catch (Exception) { 
            }

            if ((sRes != null) && (sRes != string.Empty))
            {
                return sRes;
            }
            return name;
        }
    }
}
