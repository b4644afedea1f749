/*
 * Exposes the Windows system default locale as a CultureInfo, and gives SystemSettings a
 * constructor that runs the shared static initialization before InitializeInstance.
 */
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Runtime.CompilerServices;

namespace IxviVex
{
    public partial class SystemSettings
    {
        [DllImport("kernel32.dll")]
        private static extern uint GetSystemDefaultLCID();

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static System.Globalization.CultureInfo getSystemRegionalSettings()
        {
            uint lcid = GetSystemDefaultLCID();
            // The kernel32 LCID is cast to int for the CultureInfo constructor, which throws if
            // the identifier is not a known culture.
            return new System.Globalization.CultureInfo((int)lcid);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public SystemSettings()
        {
            InitializeRuntime();
            InitializeInstance(this);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void InitializeRuntime()
        {
            eEdvgf6XKrmfh1NhoF.eLNmbREKuKZVsxyEUa.vKtKLTyzQenqi();
        }
    }
}
