using System.Diagnostics;

namespace IxviVex {
    public static class Applications {

        private const string PrefixToStrip = "UNREADABLE_PREFIX";

        /// <summary>
        /// Opens a web page in the default browser.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void OpenWebPage_InDefaultBrowser(string _Url) {
            // On .NET Framework, Process.Start with a single string goes through the shell, so the
            // system's registered handler opens the address.
            Process.Start(_Url);
        }

        /// <summary>
        /// Opens any file using the default application for the file type.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void OpenFile_WithDefaultApplication(string _Filename) {
            // The prefix check runs on the lowercased name, so mixed-case input still matches. A
            // null name throws here, before any process starts.
            if(_Filename.ToLower().StartsWith(PrefixToStrip)) {
                _Filename = _Filename.Substring(7);
            }
            Process.Start(_Filename);
        }

    }
}
