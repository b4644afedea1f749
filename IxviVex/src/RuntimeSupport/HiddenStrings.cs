// Fillers for the obfuscator's hidden string table and start-up call (see README, Hidden strings):
// nothing is decoded; a table member returns an empty string and the start-up call does nothing.

namespace HiddenStrings
{
    internal class StringTable
    {
        internal static string GetString(int index)
        {
            return "";
        }
    }
}

namespace RuntimeSupport
{
    internal partial class RuntimeGuard
    {
        static void InitializeInstance(object instance)
        {
        }
    }
}
