/*
 * Builds a CultureInfo from the Windows system default locale, not from the thread's culture.
 */
using System;
using System.Runtime.InteropServices;
using System.Globalization;

namespace IxviVex { 
    public class SystemSettings {
        
        [DllImport("kernel32.dll", EntryPoint = "GetSystemDefaultLCID")]
        private static extern System.UInt32 GetSystemDefaultLCID();

        public static CultureInfo getSystemRegionalSettings() {
            // A locale ID that .NET does not recognise makes the CultureInfo constructor throw
            // CultureNotFoundException.
            uint lcid = GetSystemDefaultLCID();
            return new System.Globalization.CultureInfo((Int32)lcid);
        }
    }
}
