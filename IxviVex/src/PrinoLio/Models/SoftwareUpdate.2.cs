/*
 * Plain data holder for one software update; most properties are nullable so unset values stay
 * null, and a helper joins the four version parts into dotted text.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Diagnostics.CodeAnalysis;

namespace PrinoLio.Models
{
    public class SoftwareUpdate
    {
        public System.Nullable<System.Guid> softwareID { get; set; }
        public System.Nullable<int> productVersionMajor { get; set; }
        public System.Nullable<int> productVersionMinor { get; set; }
        public System.Nullable<int> productVersionRelease { get; set; }
        public System.Nullable<int> productVersionRevision { get; set; }
        /// <summary>
        /// Null parts format as empty text: 1, 2, null, 7 gives "1.2..7", and all null gives "...".
        /// </summary>
        public string productVersionString() => string.Format("{0}.{1}.{2}.{3}", productVersionMajor, productVersionMinor, productVersionRelease, productVersionRevision);
        public System.Nullable<bool> isRequired { get; set; }
        public string notes { get; set; }
        public System.Nullable<DateTime> releaseDate { get; set; }
        public string region { get; set; }
        public string url { get; set; }
        public string error { get; set; }
    }
}
