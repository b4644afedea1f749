using Microsoft.Win32;

namespace IxviVex
{
    /// <summary>
    /// Reads values from the registry through the managed registry API.
    /// </summary>
    public class clsRegistry
    {
        /// <summary>
        /// The value's text, or null when the key or the value does not exist or cannot be read.
        /// </summary>
        public string GetStringValue(RegistryKey hive, string subKey, string name)
        {
            try
            {
                using (RegistryKey key = hive.OpenSubKey(subKey, false))
                {
                    object value = key == null ? null : key.GetValue(name);
                    return value == null ? null : value.ToString();
                }
            }
            catch (System.Exception)
            {
                return null;
            }
        }
    }
}
