/*
 * Looks up a country name in the resources tied to this class by key, and falls back to the given
 * name when the lookup finds nothing.
 */
using System;
using System.Text;
using System.Resources;

namespace IxviVex
{
    internal class RegistryCountries
    {
        private static System.Resources.ResourceManager resourceManager;
        /// <summary>
        /// Created on first use and kept for later calls; lookups ignore case.
        /// </summary>
        private static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceManager == null)
                {
                    resourceManager = new System.Resources.ResourceManager(typeof(RegistryCountries));
                    resourceManager.IgnoreCase = true;

                }
                return resourceManager;
            }
        }
        /// <summary>
        /// A lookup that throws, returns null or returns an empty string all give back the passed
        /// name.
        /// </summary>
        internal static string GetResourcedName(string key, string name)
        {
            string alphacode;
            try
            {
                alphacode = ResourceManager.GetString(key);
            }
            catch (Exception)
            {
                alphacode = string.Empty;
            }
            if ((alphacode != null) && (alphacode != string.Empty))
                return alphacode;
            else
                return name;
        }
    }
}
