/*
 * Reports identity and version details for an assembly, either read through reflection or parsed
 * from a given version string. Both constructors end by splitting Version into the four numeric
 * properties, so Version must be set before SeparateVersion runs. The static helpers look at the
 * assembly that contains this code, not at the caller's assembly.
 */
using System;
using System.Reflection;
using System.IO;

namespace IxviVex {
    /// <summary>
    /// The string constructor leaves myAssembly null, Id as Guid.Empty and Name null.
    /// </summary>
    public class Assembly {

        public System.Reflection.Assembly myAssembly;

        /// <summary>
        /// GetExecutingAssembly returns the assembly that contains this code, so the path is this
        /// library's own file even when another assembly calls it.
        /// </summary>
        public static string GetExecutingFilename() {
            return System.Reflection.Assembly.GetExecutingAssembly().Location;
        }

        public static string GetExecutingPath() {
            return Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
        }

        public int Major { get; private set; }
        public int Minor { get; private set; }
        public int Release { get; private set; }
        public int Revision { get; private set; }

        public string Version { get; private set; }
        public string Name { get; private set; }
        public Guid Id { get; private set; }

        public Assembly(string versionStr) {
            Version = versionStr;
            SeparateVersion();
        }

        public Assembly(System.Reflection.Assembly assembly = null) {
            // A null argument falls back to the assembly that contains this class.
            myAssembly = (assembly == null) ? System.Reflection.Assembly.GetExecutingAssembly() : assembly;

            // Each lookup has its own try, so a failure in one still lets the others fill in. Id
            // and Name keep their defaults when their lookup fails.
            try {
                Id = getAssemblyGuid(myAssembly);
            }
            catch { }

            try {
                Name = getAssemblyName(myAssembly);
            }
            catch { }

            try {
                Version = getFileVersion(myAssembly);
            }
            catch { Version = "x.x.x.x"; }

            SeparateVersion();
        }

        /// <summary>
        /// Each part is parsed independently from Version, and a missing part becomes 0. For
        /// example, "2.5" gives Major 2, Minor 5, Release 0 and Revision 0.
        /// </summary>
        private void SeparateVersion() {
            Major = getVersion_Major(Version);
            Minor = getVersion_Minor(Version);
            Release = getVersion_Release(Version);
            Revision = getVersion_Revision(Version);
        }

        private int getVersion_Major(string versionStr) {
            // RemoveEmptyEntries drops blank segments, so "1..3" splits into "1" and "3", and 3
            // becomes the minor part.
            var words = versionStr.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
            if ((words != null) && (words.Length > 0))
                return int.Parse(words[0]);
            return 0;
        }

        private int getVersion_Minor(string versionStr) {
            var words = versionStr.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
            if ((words != null) && (words.Length > 1))
                return int.Parse(words[1]);
            return 0;
        }

        private int getVersion_Release(string versionStr) {
            var words = versionStr.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
            if ((words != null) && (words.Length > 2))
                return int.Parse(words[2]);
            return 0;
        }

        private int getVersion_Revision(string versionStr) {
            var words = versionStr.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
            if ((words != null) && (words.Length > 3))
                return int.Parse(words[3]);
            return 0;
        }

        private string getAssemblyName(System.Reflection.Assembly assembly) {
            AssemblyName assemblyName = assembly.GetName();
            return assemblyName.Name;
        }

        private Guid getAssemblyGuid(System.Reflection.Assembly assembly) {
            // Only attributes declared on the assembly itself are read, without inheritance. With
            // no such attribute the method returns Guid.Empty.
            var attributes = assembly.GetCustomAttributes(typeof(System.Runtime.InteropServices.GuidAttribute), false);
            if (attributes.Length > 0)
                return new Guid(((System.Runtime.InteropServices.GuidAttribute)attributes[0]).Value);

            return Guid.Empty;
        }

        /// <summary>
        /// Reads the version from the assembly's name, which is its identity version rather than a
        /// file-version attribute, and formats all four components.
        /// </summary>
        private string getFileVersion(System.Reflection.Assembly assembly) {
            if (assembly != null) {
                var assemblyName = assembly.GetName();
                var version = assemblyName.Version;
                return version.ToString(4); //.. major.minor.release.build
            }
            return string.Empty;
        }
    }
}
