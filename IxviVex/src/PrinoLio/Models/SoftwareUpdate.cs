using System;

namespace PrinoLio.Models
{
    /// <summary>
    /// Information about a software update. If productVersion &lt; installed software version, installed software is too old to use.
    /// </summary>
    public class SoftwareUpdate
    {
        /// <summary>
        /// Software Id
        /// </summary>
        public Guid? softwareID { get; set; }

        /// <summary>
        /// Product Major verion number
        /// </summary>
        public int? productVersionMajor { get; set; }

        /// <summary>
        /// Product Minor verion number
        /// </summary>
        public int? productVersionMinor { get; set; }

        /// <summary>
        /// Product Release verion number
        /// </summary>
        public int? productVersionRelease { get; set; }

        /// <summary>
        /// Product Revision verion number
        /// </summary>
        public int? productVersionRevision { get; set; }

        public string productVersionString()
        {
            // The order is Major, Minor, Release, Revision. Anything that parses or compares this
            // string depends on that order.
            return string.Format("{0}.{1}.{2}.{3}", productVersionMajor, productVersionMinor, productVersionRelease, productVersionRevision);
        }

        /// <summary>
        /// true if this update is critical, i.e., previous plug-in no longer supported.
        /// </summary>
        public bool? isRequired { get; set; }

        /// <summary>
        /// Any release notes.
        /// </summary>
        public string notes { get; set; }

        /// <summary>
        /// Date this version of plug-in was released.
        /// </summary>
        public DateTime? releaseDate { get; set; }

        /// <summary>
        /// Not needed in V1.
        /// </summary>
        public string region { get; set; }

        /// <summary>
        /// Not needed in V1.
        /// </summary>
        public string url { get; set; }

        /// <summary>
        /// DEBUG - DO NOT RELY ON THIS
        /// </summary>
        public string error { get; set; }
    }
}
