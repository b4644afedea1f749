namespace IxviVex
{
    /// <summary>
    /// Tells whether the plug-in runs inside its installer (which switches off the edition and
    /// language checks).
    /// </summary>
    internal static class IxviVexInstall
    {
        /// <summary>
        /// The installer is not part of this code: a session in the Act! host is never an install.
        /// </summary>
        internal static bool isIxviVexInstall(ActUI actUI)
        {
            return false;
        }
    }
}
