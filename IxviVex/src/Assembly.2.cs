/*
 * Describes a .NET assembly by name, GUID and a four-part version, read either by reflection from
 * a given assembly or the executing one, or parsed from a string the caller supplies. Both
 * constructors first run the same static initialization call and InitializeInstance. They then
 * fill Version and call SeparateVersion, which splits Version on dots into Major, Minor, Release
 * and Revision. Reflection work goes through small internal static wrappers that take and return
 * object, and each result is cast back where it is used. Two static helpers return the executing
 * assembly's file location and its directory.
 */
using System;
using System.Reflection;
using System.IO;
using System.Runtime.CompilerServices;

namespace IxviVex
{
    public partial class Assembly
    {
        /// <summary>
        /// Backing fields are hidden from debugger views and exposed by the properties below, whose
        /// setters are private, so only the constructors and SeparateVersion assign them.
        /// </summary>
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private int major;

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private int minor;

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private int release;

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private int revision;

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private string version;

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private string name;

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private Guid id;
        /// <summary>
        /// Set only by the reflection constructor. The string constructor leaves it null, and Id
        /// and Name then keep Guid.Empty and null.
        /// </summary>
        private System.Reflection.Assembly myAssembly;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetExecutingFilename()
        {
		    // GetExecutingAssembly is called from inside this class, so this is the full path of
		    // the assembly that holds this class, not the caller's.
		    return (string)GetAssemblyLocation(GetExecutingAssemblyObject());
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetExecutingPath()
        {
		    // Same location as GetExecutingFilename with the file name removed, leaving only its
		    // directory.
		    return Path.GetDirectoryName((string)GetAssemblyLocation(GetExecutingAssemblyObject()));
        }
        public int Major
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return major;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            private set
            {
                major = value;
            }
        }

        public int Minor
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return minor;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            private set
            {
                minor = value;
            }
        }

        public int Release
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return release;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            private set
            {
                release = value;
            }
        }

        public int Revision
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return revision;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            private set
            {
                revision = value;
            }
        }

        public string Version
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return version;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            private set
            {
                version = value;
            }
        }

        public string Name
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return name;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            private set
            {
                name = value;
            }
        }

        public Guid Id
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return id;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            private set
            {
                id = value;
            }
        }

        #region Constructor

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Assembly(string versionStr)
        {
            // Makes the same call that InitializeRuntime makes, written inline, before
            // InitializeInstance.
            eEdvgf6XKrmfh1NhoF.eLNmbREKuKZVsxyEUa.vKtKLTyzQenqi();
            InitializeInstance(this);
            // The string is used as given. A null string fails at the Split in getVersion_Major,
            // and a segment that is not an integer throws from int.Parse.
            Version = versionStr;
            SeparateVersion();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Assembly(System.Reflection.Assembly assembly = null)
        {
            InitializeRuntime();
            InitializeInstance(this);
		    // Falls back to the assembly holding this class when no assembly is passed, so
		    // myAssembly is not null after this line.
		    myAssembly = (System.Reflection.Assembly)(assembly ?? GetExecutingAssemblyObject());
		    Id = getAssemblyGuid(myAssembly);
		    Name = getAssemblyName(myAssembly);
		    // Version must be assigned before SeparateVersion, which reads it back to fill the
		    // four parts.
		    Version = getFileVersion(myAssembly);
            SeparateVersion();
        }

        #endregion Constructor

        #region Private Methods

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SeparateVersion()
        {
            // The string is split once per part. For "2.5" this gives Major 2, Minor 5, Release 0
            // and Revision 0, and an empty string gives all zeros.
            Major = getVersion_Major(Version);
            Minor = getVersion_Minor(Version);
            Release = getVersion_Release(Version);
            Revision = getVersion_Revision(Version);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private int getVersion_Major(string versionStr)
        {
            int versionNum = 0;
            string[] version = null;
		    // RemoveEmptyEntries drops empty segments, so "1..3" becomes ["1","3"] and later parts
		    // shift left: Minor becomes 3 and Release 0.
		    version = versionStr.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
		    if (version != null && version.Length > 0)
			    versionNum = int.Parse(version[0]);
		    return versionNum;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private int getVersion_Minor(string versionStr)
        {
            int versionNum = 0;
            string[] version = null;
            version = (string[])SplitString(versionStr, new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
            // Index 1 is read only when at least two segments exist; otherwise Minor stays 0.
            if (version != null && version.Length > 1)
                versionNum = ParseInt(version[1]);
            return versionNum;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private int getVersion_Release(string versionStr)
        {
            int versionNum = 0;
            string[] version = null;
            version = (string[])SplitString(versionStr, new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
            // Same pattern as getVersion_Minor, at index 2, so Release is 0 for versions with
            // fewer than three segments.
            if (version != null && version.Length > 2)
                versionNum = ParseInt(version[2]);
		    return versionNum;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private int getVersion_Revision(string versionStr)
        {
            int versionNum = 0;
            string[] version = null;
            version = (string[])SplitString(versionStr, new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
            // Segments after the fourth are ignored, so "1.2.3.4.5" yields Revision 4.
            if (version != null && version.Length > 3)
                versionNum = ParseInt(version[3]);
		    return versionNum;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string getAssemblyName(System.Reflection.Assembly assembly)
        {
            // AssemblyName.Name is the simple name, without version, culture or public key.
            AssemblyName a = (AssemblyName)GetAssemblyNameObject(assembly);
		    return (string)GetNameString(a);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private Guid getAssemblyGuid(System.Reflection.Assembly assembly)
        {
            object[] attributes = default(object[]);
		    bool isUnit = false;
		    Guid id = Guid.Empty;
		    // Looks only at GuidAttribute applied to the assembly itself, because the inherit flag
		    // is false.
		    attributes = (object[])GetCustomAttributes(assembly, GetTypeFromHandle(typeof(System.Runtime.InteropServices.GuidAttribute).TypeHandle), false);
		    isUnit = attributes.Length != 0;
		    // Only the first attribute is used. Its string value goes through the Guid
		    // constructor, which throws FormatException if it is not a valid GUID, and without the
		    // attribute the result stays Guid.Empty.
		    if (isUnit)
		    {
			    id = new Guid((string)GetGuidValue((System.Runtime.InteropServices.GuidAttribute)attributes[0]));
		    }

		    return id;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string getFileVersion(System.Reflection.Assembly assembly)
        {
            string fileVersion = default(string);
		    Version version = default(Version);
		    bool isNotMainAssembly = false;
            // The comparison against null makes this true whenever assembly is non-null, and a
            // null assembly yields an empty version string.
            isNotMainAssembly = AreDifferent(assembly, null);
            if (isNotMainAssembly)
            {
                version = (Version)GetNameVersion(GetAssemblyNameObject(assembly));
                fileVersion = (string)VersionToString(version, 4);
            }
            else
            {
                fileVersion = string.Empty;
            }
		    return fileVersion;
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetExecutingAssemblyObject()
        {
            // Returns the assembly containing this code, typed as object; callers cast it back to
            // System.Reflection.Assembly.
            return System.Reflection.Assembly.GetExecutingAssembly();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetAssemblyLocation(object a)
		    => ((System.Reflection.Assembly)a).Location;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void InitializeRuntime()
        {
            // Called first by the reflection constructor, ahead of InitializeInstance.
            eEdvgf6XKrmfh1NhoF.eLNmbREKuKZVsxyEUa.vKtKLTyzQenqi();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object SplitString(object a, object c, StringSplitOptions e)
		    => ((string)a).Split((char[])c, e);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int ParseInt(object a)
        {
            // Parses with the current culture. A segment that is not numeric throws
            // FormatException, and one beyond the int range throws OverflowException.
            return int.Parse((string)a);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetAssemblyNameObject(object a)
		    => ((System.Reflection.Assembly)a).GetName();

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetNameString(object a)
		    => ((AssemblyName)a).Name;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static Type GetTypeFromHandle(RuntimeTypeHandle a)
        {
            return Type.GetTypeFromHandle(a);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetCustomAttributes(object a, Type c, bool e)
		    => ((System.Reflection.Assembly)a).GetCustomAttributes(c, e);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetGuidValue(object a)
		    => ((System.Runtime.InteropServices.GuidAttribute)a).Value;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool AreDifferent(object a, object c)
        {
            // Both arguments are cast and compared with the Assembly inequality operator, so
            // passing null as c tests whether a is non-null.
            return (System.Reflection.Assembly)a != (System.Reflection.Assembly)c;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetNameVersion(object a)
		    => ((AssemblyName)a).Version;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object VersionToString(object a, int c)
		    => ((Version)a).ToString(c);

        #endregion
    }
}
