/*
 * Wraps one logged-on Act.Framework session together with a set of general helpers built around
 * it. Each constructor first obtains a logged-on framework in one of three ways: logging on to a
 * named database on a host, opening a pad file, or taking a framework that is already logged on.
 * Only then does it call initialiseMembers, which builds the database wrapper and the entity
 * collection objects, hands each collection this object, and finally publishes it through the
 * static instance property. The folder properties derive file locations from the registry install
 * directory and from the workgroup path the framework reports. The remaining members are mostly
 * static formatting and parsing helpers for phone numbers, dates, money, addresses and record
 * details text, plus routines that set calendar delegate access levels.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Documents;

using System.Runtime.InteropServices;
using System.Diagnostics;

using IxviVex;
using System.Globalization;
using System.Runtime.CompilerServices;
using Act.Framework.Phones;

namespace IxviVex
{
    public class ActLibrary
    {
        /// <summary>
        /// Shared reference that other code uses to reach the most recently initialised library. It
        /// is assigned only as the final step of initialiseMembers, so if building any collection
        /// throws, it keeps whatever value it had before.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        public static ActLibrary instance { [MethodImpl(MethodImplOptions.NoInlining)] get; [MethodImpl(MethodImplOptions.NoInlining)] set; }
        public static int MaximumCharacterFieldLength = 450;
        /// <summary>
        /// Row markup for one line of details text, filled in by FormatHTMLDetails through
        /// string.Format. Because {0} occurs twice, the same line text lands both inside the style
        /// element and inside the paragraph. Any literal brace added to this template must be
        /// doubled, or string.Format throws a FormatException.
        /// </summary>
        public static string htmlLineTemplate = @"        <tr style=""background-color:#FFFFFF;"">" + Environment.NewLine +
                                                @"          <td height=""22"" style=""background-color:#FFFFFF;padding:0px 5px;"">" + Environment.NewLine +
                                                @"            <div class=""fonttext"" style=""margin:0;padding:0;display:inline;"">" + Environment.NewLine +
                                                @"              <font style=""font-family:Arial, Helvetica, sans-serif;font-size:12px;color:#232323;margin:0;padding:0;"">" + Environment.NewLine +
                                                @"                <style type =""text/css"">{0}</style>" + Environment.NewLine +
                                                @"                <p>{0}</p>" + Environment.NewLine +
                                                @"              </font>" + Environment.NewLine +
                                                @"            </div>" + Environment.NewLine +
                                                @"          </td>" + Environment.NewLine +
                                                @"        </tr>" + Environment.NewLine;

        /// <summary>
        /// The framework session every other instance member works through. Path properties, phone
        /// helpers and calendar permission methods all read from it, so it must be logged on before
        /// they are used.
        /// </summary>
        public Act.Framework.ActFramework actfwk;
        public Assembly Plugin;

        /// <summary>
        /// Built from actfwk in initialiseMembers; UseHTMLDetails reads its version to choose
        /// between HTML and plain details.
        /// </summary>
        public ActDatabase actDB;
        /// <summary>
        /// Each collection object here receives this library in initialiseMembers rather than the
        /// bare framework, so it can reach actfwk and the helpers in this class. None of them is
        /// set until a logon has succeeded.
        /// </summary>
        public Activities Activities;
        public Companies Companies;
        public Contacts Contacts;
        public Groups Groups;
        public Histories Histories;
        public MutableEntities MutableEntities;
        public Opportunities Opportunities;
        public PickLists PickLists;
        public Relationships Relationships;
        public Teams Teams;
        public Users Users;

        /// <summary>
        /// Lower date bound. Both parseDate overloads compare a parsed year against its year to
        /// detect years that came out too small.
        /// </summary>
        public static DateTime actMinDate = new DateTime(1754, 1, 1, 0, 30, 0);
        public static DateTime actMaxDate = new DateTime(3000, 1, 1, 0, 30, 0);
        public static DateTime actSmallDateMin = new DateTime(1900, 1, 2);  // Minimum allowable date of data store is stated to be '1-1-1900'. '2-1-1900' is used here so Smalldatetime columns don't break.


     

        /// <summary>
        /// Logs on to a named database on a server. A blank or whitespace host becomes "localhost"
        /// and a null password becomes empty before the call. With _SurpressVersionChecks set,
        /// LogOn is reached through Reflection.invokeMethod with the longer argument list instead
        /// of the four-argument overload. initialiseMembers runs only after LogOn returns, so the
        /// collections are never built against a framework that failed to log on.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public ActLibrary(string _DatabaseName, string _DatabaseHost, string _Username, string _Password, bool _SurpressVersionChecks = false)
        {
            actfwk = new Act.Framework.ActFramework();

            if (string.IsNullOrWhiteSpace(_DatabaseHost)) _DatabaseHost = "localhost";
            if (_Password == null) _Password = string.Empty;

            if (_SurpressVersionChecks)
            {
                Reflection.invokeMethod(actfwk, "LogOn", new object[] { _Username, _Password, "", _DatabaseHost, _DatabaseName, true, true, true, true, true, Act.Framework.LogonTrack.Track_None });
            }
            else
                actfwk.LogOn(_Username, _Password, _DatabaseHost, _DatabaseName);

            initialiseMembers();
        }

        /// <summary>
        /// Logs on by opening a pad file with the given credentials. A NotLoggedOnException from
        /// LogOn or from initialiseMembers reaches the caller unchanged, and instance is not
        /// reassigned in that case.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public ActLibrary(string _PadFilename, string _Username, string _Password)
        {
            try
            {
                actfwk = new Act.Framework.ActFramework();
                actfwk.LogOn(_PadFilename, _Username, _Password);
                initialiseMembers();
            }
            catch (Act.Framework.NotLoggedOnException) { throw; }
        }

        /// <summary>
        /// Uses a framework that is already logged on (the host's).
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public ActLibrary(Act.Framework.ActFramework _ActFramework)
        {
            // No LogOn happens here, so the caller must pass a framework that is already logged
            // on; isLoggedIn can confirm that later.
            actfwk = _ActFramework;
            initialiseMembers();
        }

        /// <summary>
        /// Order matters here: actDB is built from actfwk first, then each collection is given this
        /// library, and instance is set last. Every constructor calls this only after actfwk holds
        /// a logged-on session.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        void initialiseMembers()
        {
            try
            {
                Plugin = new Assembly((System.Reflection.Assembly)null);

                actDB = new ActDatabase(actfwk);
                Activities = new Activities(this);
                Companies = new Companies(this);
                Contacts = new Contacts(this);
                Groups = new Groups(this);
                Histories = new Histories(this);
                MutableEntities = new MutableEntities(this);
                Opportunities = new Opportunities(this);
                PickLists = new PickLists(this);
                Relationships = new Relationships(this);
                Teams = new Teams(this);
                Users = new Users(this);

                // Assigned last so instance never points at an object whose collections are still
                // unset.
                instance = this;
            }
            catch (Act.Framework.NotLoggedOnException) { throw; }
        }

        /// <summary>
        /// Never returns false. A missing framework, or one that is not logged on, throws
        /// NotLoggedOnException, so callers can use this as a guard and only ever see true.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool isLoggedIn()
        {
            if (actfwk == null || !actfwk.IsLoggedOn)
                throw new Act.Framework.NotLoggedOnException();
            else return true;
        }

        /// <summary>
        /// Returns the process's current working directory, which can differ from the folder
        /// holding the executable, with a trailing backslash added when it is absent. The loop body
        /// runs at most once, because the appended backslash ends it. An empty string is returned
        /// as is.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string getExecutingPath()
        {
            string s = Directory.GetCurrentDirectory();

            while (!string.IsNullOrEmpty(s) && !s.EndsWith("\\"))
                s += "\\";

            return s;
        }

        /// <summary>
        /// Reads the install directory from the Wow6432Node key under HKEY_LOCAL_MACHINE; a missing
        /// or blank value falls back to a fixed Program Files (x86) path. The result always ends
        /// with a backslash, which PluginsFolder and getToolsFileName rely on when they append
        /// subfolder names.
        /// </summary>
        public string installpath
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                clsRegistry r = new clsRegistry();

                string s = r.GetStringValue(Microsoft.Win32.Registry.LocalMachine, @"SOFTWARE\Wow6432Node\ACT-SONIC", "Install Directory");

                if (string.IsNullOrWhiteSpace(s))
                    s = @"C:\Program Files (x86)\ACT-SONIC\";

                string o = s.EndsWith("\\") ? s : s + "\\";

                if (string.IsNullOrEmpty(o))
                {
                    s = getExecutingPath();
                    o = s.EndsWith("\\") ? s : s + "\\";
                }

                return o;
            }
        }

        /// <summary>
        /// Like the other folder properties below, this appends its subfolder straight onto
        /// databasepath with no separator added. Each result is therefore a proper subfolder only
        /// when the workgroup path ends with a backslash; for example, "C:\Data\" gives
        /// "C:\Data\Layouts\".
        /// </summary>
        public string layoutpath
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return databasepath + @"Layouts\";
            }
        }

        public string reportpath
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return databasepath + @"Reports\";
            }
        }
       

        public string templatepath
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return databasepath + @"Templates\";
            }
        }

        public string dashboardpath
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return databasepath + @"Dashboard\";
            }
        }

        public string attachmentpath
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return databasepath + @"Attachments\";
            }
        }

        /// <summary>
        /// Comes straight from the framework's supplemental file manager, so it needs a logged-on
        /// actfwk. The layout, report, template, dashboard and attachment paths, getDBFilesFileName
        /// and GetDatabaseFilesFolder all build on it.
        /// </summary>
        public string databasepath
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return actfwk.SupplementalFileManager.Workgroup.Path;
            }
        }

        /// <summary>
        /// General form of the folder properties: "Layouts" yields databasepath + "Layouts\", the
        /// same as layoutpath. SUBFOLDER is not checked, so a value containing backslashes yields a
        /// deeper path.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetDatabaseFilesFolder(string SUBFOLDER)
        {
            return string.Format(@"{0}{1}\", databasepath, SUBFOLDER);
        }



        /// <summary>
        /// Built on installpath, so it inherits that property's registry lookup and fallback path.
        /// </summary>
        public string PluginsFolder
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return string.Format(@"{0}Plugins\", installpath);
            }
        }



        /// <summary>
        /// Builds a path in a fixed folder under the user's roaming application data, creating that
        /// folder on the first call if it is missing. The file name itself is not cleaned, unlike
        /// in getTempFileName and getDesktopFileName.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string getAppDataFileName(string filename)
        {
            string folder;
            folder = string.Format(@"{0}\ACT!Today\", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));

            if (!Directory.Exists(folder))
                Directory.CreateDirectory(folder);

            return string.Format(@"{0}{1}", folder, filename);
        }

        /// <summary>
        /// Places the file in the "Files" subfolder of the database folder; nothing here creates
        /// that folder or checks that the file exists.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string getDBFilesFileName(string filename)
        {
            return string.Format(@"{0}Files\{1}", databasepath, filename);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string getTemplateFileName(string filename)
        {
            return string.Format(@"{0}{1}", templatepath, filename);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string getReportFileName(string filename)
        {
            return string.Format(@"{0}{1}", reportpath, filename);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string getAttachmentsFileName(string filename)
        {
            return string.Format(@"{0}{1}", attachmentpath, filename);
        }

        /// <summary>
        /// Removes every character that is invalid in a file name, directory separators included,
        /// before joining the name to the system temp folder. For example, "a/b:c.txt" becomes
        /// "abc.txt" in the temp folder root. A null filename throws.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string getTempFileName(string filename)
        {
            string cFilename = string.Join("", filename.Split(System.IO.Path.GetInvalidFileNameChars()));

            return string.Format(@"{0}{1}", System.IO.Path.GetTempPath(), cFilename);
        }


        /// <summary>
        /// Returns the exact template when it exists. Otherwise it searches the template folder for
        /// a name with "*" inserted before the extension ("Quote.docx" is searched as
        /// "Quote*.docx"), returns the last match after sorting with SortFileInfo_ByModifiedDate,
        /// and returns null when nothing matches.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string getTemplateFileName(string filename, bool checkstartswith)
        {
            // The exact name is tried first, so an existing file with that name wins over any
            // newer wildcard match.
            string templateFilename = string.Format(@"{0}{1}", templatepath, filename);

            if (File.Exists(templateFilename))
                return templateFilename;

            // The star goes before the last dot only, so "Quote.v2.docx" is searched as
            // "Quote.v2*.docx".
            int lastIndex = filename.LastIndexOf('.');
            // A name with no dot gets "*" appended instead: "Quote" becomes "Quote*".
            string startsWith = (lastIndex > -1 && lastIndex < filename.Length ? filename.Insert(lastIndex, "*") : filename + "*");

            // If the template folder does not exist, GetFiles throws DirectoryNotFoundException
            // rather than the method returning null.
            DirectoryInfo directory = new DirectoryInfo(templatepath);
            FileInfo[] foundFilesInfo = directory.GetFiles(startsWith, SearchOption.TopDirectoryOnly);

            if (foundFilesInfo.Length == 0)
                return null;

            List<FileInfo> foundFiles = new List<FileInfo>(foundFilesInfo);
            foundFiles.Sort(new SortFileInfo_ByModifiedDate());

            return foundFiles[foundFiles.Count - 1].FullName;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string getPluginsFileName(string filename)
        {
            return string.Format(@"{0}{1}", PluginsFolder, filename);
        }

        /// <summary>
        /// Built on installpath, giving installpath + "Tools\" + filename.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string getToolsFileName(string filename)
        {
            return string.Format(@"{0}Tools\{1}", installpath, filename);
        }

        /// <summary>
        /// Cleans the name the same way getTempFileName does, then places it in the current user's
        /// desktop folder.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string getDesktopFileName(string filename)
        {
            string cFilename = string.Join("", filename.Split(System.IO.Path.GetInvalidFileNameChars()));

            return Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) + "\\" + cFilename;
        }


        /// <summary>
        /// Keeps only the digits of PHONE and regroups them by length. Eleven digits are grouped
        /// 2-3-3-3, so "61123456789" becomes "61 123 456 789". Ten digits are grouped 4-3-3, so
        /// "(01) 2345 6789" becomes "0123 456 789". Any other digit count returns the original
        /// input unchanged, punctuation included, and null or empty returns "".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Format_Phone(string PHONE)
        {
            StringBuilder builder;
            string phoneChaff;
            int i;
            char currChar;
            string phoneChaffLocal;

            if (string.IsNullOrEmpty(PHONE))
                return "";

            builder = new StringBuilder();
            for (i = 0; i < PHONE.Length; i++)
            {
                currChar = PHONE[i];

                if (Char.IsDigit(currChar))
                    builder.Append(currChar);
            }

            phoneChaffLocal = builder.ToString();   // Strip out all the junk to get the raw number.

            if (!string.IsNullOrEmpty(phoneChaffLocal) && phoneChaffLocal.Length == 11)
                phoneChaff = phoneChaffLocal.Substring(0, 2) + " " + phoneChaffLocal.Substring(2, 3) + " " + phoneChaffLocal.Substring(5, 3) + " " + phoneChaffLocal.Substring(8);
            else if (!string.IsNullOrEmpty(phoneChaffLocal) && phoneChaffLocal.Length == 10)
                phoneChaff = phoneChaffLocal.Substring(0, 4) + " " + phoneChaffLocal.Substring(4, 3) + " " + phoneChaffLocal.Substring(7, 3);
            else
                phoneChaff = PHONE;

            return phoneChaff;
        }

        /// <summary>
        /// Looks up the country code and default mask by country name, with an empty or null name
        /// treated as "Australia", then builds a framework PhoneNumber. rawNumber must not be null,
        /// because TrimStart is called on it.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public Act.Framework.Phones.PhoneNumber formatPhone(string rawNumber, string countryName, bool removeCountryCode)
           {
            Act.Framework.Phones.PhoneManager phoneManager = actfwk.PhoneManager;
            int countryCode;
            string cleanNumber;
            Act.Framework.Phones.Mask mask;
            Act.Framework.Phones.PhoneNumber phoneNumber;

            if (countryName == null || countryName == "")
                countryName = "Australia";

            countryCode = phoneManager.GetCountryCodeFromCountry(countryName);
            mask = actfwk.PhoneManager.GetDefaultMask(countryName, true);

            // Only leading spaces are removed; other punctuation stays, so "+61…" does not start
            // with "61" and keeps its prefix.
            cleanNumber = rawNumber.TrimStart(' ');

            // With code 61, "61212345678" becomes "212345678"; the match is a plain prefix test on
            // the digits of the code.
            if (removeCountryCode && cleanNumber.StartsWith(countryCode.ToString()))
                cleanNumber = cleanNumber.Substring(countryCode.ToString().Length);

            // The untouched rawNumber is passed alongside the cleaned number and the mask.
            phoneNumber = new Act.Framework.Phones.PhoneNumber(cleanNumber, rawNumber, mask, countryCode);

            return phoneNumber;
        }

        /// <summary>
        /// Works in the reverse direction from formatPhone: it parses the country code and derives
        /// the country name from it for the mask lookup. A blank code string gives 61.
        /// Convert.ToInt16 throws for text that is not a whole number or that falls outside the
        /// short range.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public Act.Framework.Phones.PhoneNumber formatPhoneNumber(string rawNumber, string countryCodeString, bool removeCountryCode)
        {
            Act.Framework.Phones.PhoneManager phoneManager = (Act.Framework.Phones.PhoneManager)actfwk.PhoneManager;
            int countryCode = !string.IsNullOrWhiteSpace(countryCodeString) ? Convert.ToInt16(countryCodeString) : 61;
            string cleanNumber;
            string countryName = phoneManager.GetCountryFromCountryCode(countryCode);
            Act.Framework.Phones.Mask mask;
            Act.Framework.Phones.PhoneNumber phoneNumber, returnPhoneNumber;

            mask = (Act.Framework.Phones.Mask)actfwk.PhoneManager.GetDefaultMask(countryName, true);

            cleanNumber = rawNumber.TrimStart(' ');

            if (removeCountryCode && cleanNumber.StartsWith(countryCode.ToString()))
                cleanNumber = cleanNumber.Substring(countryCode.ToString().Length);

            phoneNumber = new Act.Framework.Phones.PhoneNumber(cleanNumber, rawNumber, mask, countryCode);
            returnPhoneNumber = phoneNumber;

            return returnPhoneNumber;
        }

        /// <summary>
        /// Moves STARTDATE by whole weekdays, skipping Saturdays and Sundays; public holidays are
        /// not considered. ADD_DAYS of zero returns STARTDATE unchanged, even when it falls on a
        /// weekend.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static DateTime AddBusinessDays(DateTime STARTDATE, int ADD_DAYS)
        {
            var dateTime = STARTDATE;
            if (ADD_DAYS < 0)
            {
                var daysSubtracted = 0;
                // Each pass steps back one day and jumps over a weekend to the Friday before.
                // Monday with -1 steps to Sunday, then back two more days to Friday; Saturday with
                // -1 lands directly on Friday.
                while (daysSubtracted > ADD_DAYS)
                {
                    dateTime = dateTime.AddDays(-1);
                    if (dateTime.DayOfWeek == DayOfWeek.Saturday)
                        dateTime = dateTime.AddDays(-1);
                    else if (dateTime.DayOfWeek == DayOfWeek.Sunday)
                        dateTime = dateTime.AddDays(-2);
                    daysSubtracted -= 1;
                }
                return dateTime;
            }

            var daysToAdd = ADD_DAYS;
            // Only weekdays reduce the count, so Friday plus 1 passes Saturday and Sunday and
            // returns Monday, and Sunday plus 1 also returns Monday.
            while (daysToAdd > 0)
            {
                dateTime = dateTime.AddDays(1);
                if (dateTime.DayOfWeek != DayOfWeek.Saturday && dateTime.DayOfWeek != DayOfWeek.Sunday)
                    daysToAdd -= 1;
            }
            return dateTime;
        }

        /// <summary>
        /// Passes the text straight to the framework's duration parser; any parse failure surfaces
        /// from that call.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static TimeSpan ParseDuration(string DURATION_STRING)
        {
            return Act.Framework.Activities.ActivityDateTimeUtilities.ParseDurationString(DURATION_STRING);
        }

        /// <summary>
        /// Instance method only in form; it uses nothing from this object and just forwards to the
        /// framework's duration formatter.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string Time_ToString(TimeSpan DURATION)
        {
            return Act.Framework.Activities.ActivityDateTimeUtilities.DurationString(DURATION, false);
        }

        // DATES
        // Date Format Strings
        // http://msdn.microsoft.com/en-gb/library/8kb3ddd4.aspx

        // Extract
        // http://social.msdn.microsoft.com/Forums/en-US/csharpgeneral/thread/17f39721-ef50-4631-89fe-86110f4b51bc

        [MethodImpl(MethodImplOptions.NoInlining)]
        public DateTime? parseDate(string dateStr)
        {
            // Tries a fixed list of Australian-culture patterns in order and returns null instead
            // of throwing on any failure, including null input.
            try
            {
                // The true argument makes the culture honour any user overrides from the machine's
                // regional settings.
                IFormatProvider ifp = new CultureInfo("en-AU", true);
                string[] ACTDATEFORMAT = new[] { "d/M/yyyy",
                                        "dd/M/yyyy",
                                        "dd/MM/yyyy",
                                        "dd/m/yyyy",
                                        "dddd, d MMMM yyyy",
                                        "MM/dd/yyyy",
                                        "M/d/yyyy",
                                        "dd-MM-yyyy",
                                        "MMM d yyyy",
                                        "dd MMM yyyy",
                                        "d MMM yyyy",
                                        "d MMM yy" };

                // AllowWhiteSpaces tolerates leading, trailing and inner extra spaces around the
                // pattern parts.
                DateTime rd = DateTime.ParseExact(dateStr, ACTDATEFORMAT, ifp, DateTimeStyles.AllowWhiteSpaces);

                // A year before actMinDate's year is rebuilt as "20" plus the year's digits from
                // the third onward; for example, 1024 becomes 2024. AddYears then shifts the date
                // by the difference, keeping the day and month.
                if (rd.Year < actMinDate.Year)
                {
                    int year = Convert.ToInt32("20" + rd.Year.ToString().Substring(2));

                    rd = rd.AddYears(year - rd.Year);
                }
                return rd;
            }
            catch
            {
                return null;
            }
        }


        // THis function handles dates in the format specified by the string format given.
        // This is useful for various connectors that do not share date string formats with ACT!
        [MethodImpl(MethodImplOptions.NoInlining)]
        public DateTime? parseDate(string dateStr, string dateFormat)
        {
            // With a format, it parses exactly that pattern in the current culture; with a null or
            // empty format, it falls back to DateTime.Parse. The low-year handling matches the
            // single-argument overload, and any failure returns null.
            try
            {
                string[] ACTDATEFORMAT = new[] { dateFormat };
                DateTime dt = (!string.IsNullOrEmpty(dateFormat)) 
                                ? DateTime.ParseExact(dateStr, ACTDATEFORMAT, System.Globalization.CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces)
                                : DateTime.Parse(dateStr);

                if (dt.Year < actMinDate.Year)
                {
                    int year = Convert.ToInt32("20" + dt.Year.ToString().Substring(2));

                    dt = dt.AddYears(year - dt.Year);
                }
                return dt;
            }
            catch
            {
                return null;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public DateTime? parseTime(string dateStr)
        {
            // Accepts 24-hour and 12-hour times with or without seconds. Because the patterns hold
            // no date, ParseExact fills in the current date, so the result carries today's date
            // and callers should read only its time part. Any failure returns null.
            try
            {
                IFormatProvider ifp = new CultureInfo("en-AU", true);

                string[] dateFormat = new[] { 
                                        "HH:mm",
                                        "HH:mm:ss",
                                        "h:mm tt",           // 4:30 PM
                                        "h:mm:ss tt"
                                    };

                return DateTime.ParseExact(dateStr, dateFormat, ifp, DateTimeStyles.AllowWhiteSpaces);
            }
            catch
            {
                return null;
            }
        }


        /// <summary>
        /// Return the difference in Months between two dates accurate to decimal places
        /// </summary>
        /// <param name="startDateTime"></param>
        /// <param name="endDateTime"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static double ReturnDiffereceBetweenTwoDatesInMonths(DateTime startDateTime, DateTime endDateTime)
        {
            // Counts whole calendar months by stepping AddMonths(1) from the start while that
            // still falls before the end, then adds the remainder as a fraction of the following
            // month's length. From 15 Jan to 30 Mar: two steps reach 15 Mar, 15 days remain, 15
            // Mar to 15 Apr is 31 days, so the result is about 2.48. An end exactly one month on
            // gives 31/31 = 1, and an end at or before the start gives 0.
            double wholeMonths = 0;
            double fractionMonth = 0;

            DateTime temp = startDateTime;
            while (endDateTime > temp.AddMonths(1))
            {
                temp = temp.AddMonths(1);
                wholeMonths++;
            }
            if (endDateTime > temp)
            {
                TimeSpan restOfTime = endDateTime.Subtract(temp);
                fractionMonth = (restOfTime.TotalDays);
            }

            return (wholeMonths + fractionMonth / (temp.AddMonths(1) - temp).TotalDays);
        }

        // DATES - Test in a particular date is a Weekend
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool isWeekend(DateTime _date)
        {
            // Looks only at the day of the week; holidays are not considered.
            bool result = false;
            if ((_date.DayOfWeek == DayOfWeek.Saturday) || (_date.DayOfWeek == DayOfWeek.Sunday))
            {
                result = true;
            }
            return result;
        }

        // DATES - Test in a particular date is a Work Day
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool isWorkDay(DateTime _date)
        {
            return (!isWeekend(_date));
        }

        // TIME INTERVALS
        [MethodImpl(MethodImplOptions.NoInlining)]
        public TimeUnits getTimeUnit(string _tu)
        {
            // Matching is case-insensitive through ToUpper, and any unrecognised text falls back
            // to DAYS. A null argument throws.
            TimeUnits t = TimeUnits.DAYS;
            string u = _tu;

            u = u.ToUpper();

            switch (u)
            {
                case "SECONDS":
                    t = TimeUnits.SECONDS;
                    break;
                case "MINUTES":
                    t = TimeUnits.MINUTES;
                    break;
                case "HOURS":
                    t = TimeUnits.HOURS;
                    break;
                case "DAYS":
                    t = TimeUnits.DAYS;
                    break;
                case "WEEKS":
                    t = TimeUnits.WEEKS;
                    break;
                case "MONTHS":
                    t = TimeUnits.MONTHS;
                    break;
                case "YEARS":
                    t = TimeUnits.YEARS;
                    break;
                default:
                    t = TimeUnits.DAYS;
                    break;
            }
            return t;
        }

        // STRING 
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Plural(int count, string singleSuffix = "", string puralSuffix = "s")
        {
            // Only a count of exactly 1 picks singleSuffix, so 0 and negative counts get the
            // plural suffix.
            return (count == 1) ? singleSuffix : puralSuffix;
        }

        // STRING
        // To format valid characters for a filename.
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string CleanFilename(string FILENAME)
        {
            // Drops characters that are invalid in a path, plus '/'. Backslash is not in that set,
            // so it survives; getTempFileName removes file-name characters instead. A null
            // FILENAME throws.
            string Filename = "";
            string Data = FILENAME;
            List<char> INVALIDPATHCHARACTERS = new List<char>(Path.GetInvalidPathChars()); // ACT does not specify which character are valid, so we have to use generics and relay on the .NET core data

            INVALIDPATHCHARACTERS.Add('/');
            for (int i = 0; i < Data.Length; ++i)
            {
                char c = Data[i];
                if (!INVALIDPATHCHARACTERS.Contains(c))
                {
                    Filename = Filename + c;
                }
            }
            return Filename;
        }

        // STRING
        // To format valid characters for a filename, replacing invalid characters with REPLACE_CHAR
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string CleanFilename(string FILENAME, string REPLACE_CHAR)
        {
            // Same character set as the single-argument overload, but each rejected character is
            // replaced by REPLACE_CHAR rather than dropped; a multi-character REPLACE_CHAR is
            // inserted whole.
            string Filename = "";
            string Data = FILENAME;
            List<char> INVALIDPATHCHARACTERS = new List<char>(Path.GetInvalidPathChars());
          
            INVALIDPATHCHARACTERS.Add('/');
            for (int i = 0; i < Data.Length; ++i)
            {
                char c = Data[i];
                if (INVALIDPATHCHARACTERS.Contains(c))
                {
                    Filename = Filename + REPLACE_CHAR;
                }
                else
                    Filename = Filename + c;
            }
            return Filename;
        }


        // STRING
        // TAKES LIST OF STRINGS and CREATE A SINGLE SEMI COLON SEPERATED STRING
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string ListToString(List<string> OBJECTS)
        {
            // Appends each item followed by ';', then trims trailing ';' and spaces from the whole
            // string. ["a","b"] gives "a;b", and a null item adds an empty entry. A null list
            // throws.
            StringBuilder sb = new StringBuilder();
            foreach (var i in OBJECTS)
            {
                try
                {
                    sb.AppendFormat(@"{0};", i);
                }
                catch { }
            }
            return sb.ToString().TrimEnd(new char[] { ';', ' ' });
        }
        /// <summary>
        /// Splits on ';', dropping empty pieces before trimming, so "a; b;;c" gives ["a","b","c"],
        /// while a piece made only of spaces survives as "". A null STRING throws.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<string> StringToList(string STRING)
        {
            List<string> lt = new List<string>();
            string[] list = STRING.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string i in list)
            {
                try
                {
                    lt.Add(i.Trim());
                }
                catch { }
            }
            return lt;
        }

        // STRING
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string TrimToLength(string TEXT, int LENGTH)
        {
            // Cuts to the first LENGTH characters; null, empty and short text are returned
            // unchanged. A negative LENGTH makes Substring throw on non-empty text.
            if ((!string.IsNullOrEmpty(TEXT)) && (TEXT.Length > LENGTH))
            {
                return TEXT.Substring(0, LENGTH);
            }
            return TEXT;
        }

        // STRING
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Format_ABN(string RAW_ABN)
        {
            // Only text of exactly 11 characters is regrouped 2-3-3-3, for example "12345678901"
            // to "12 345 678 901". The characters are not checked to be digits, and any other
            // input is returned as given.
            return ((string.IsNullOrEmpty(RAW_ABN)) || (RAW_ABN.Length != 11))
                        ? RAW_ABN
                        : RAW_ABN.Substring(0, 2) + " " + RAW_ABN.Substring(2, 3) + " " + RAW_ABN.Substring(5, 3) + " " + RAW_ABN.Substring(8);
        }


        /// <summary>
        /// Values of one to three characters are taken to be abbreviations already and returned
        /// unchanged. Longer values, along with null or empty ones, are compared exactly against
        /// the Description of each item in the "State" pick list. The first match returns that
        /// item's Value, and no match or no pick list returns STATE as given.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        // Function to do a translation of States to their abbrieviation.
        // Ideally, this should be a localised pick-list for the user depending on where they live.
        public string Get_AbbrieviatedState(string STATE)
        {
            string state = STATE;

            if (string.IsNullOrEmpty(STATE) || STATE.Length > 3)
            {
                Act.Framework.PickLists.PickList pl = PickLists.getPickList("State", false);

                if (pl != null)
                {
                    foreach (Act.Framework.PickLists.PickListItem item in pl.Items)
                    {
                        if (item.Description == STATE)
                        {
                            state = item.Value.ToString();
                            break;
                        }
                    }
                }
            }

            return state;
        }

        /// <summary>
        /// Joins the non-empty parts in a fixed order, choosing each separator by what came before.
        /// ADDRESS2 follows with a space, ADDRESS3 and SUBURB follow with a comma, STATE follows
        /// SUBURB with a space or anything else with a comma, and POSTCODE and COUNTRY follow with
        /// a space. ("A1","A2","","Town","ST","1234","Land") gives "A1 A2, Town ST 1234 Land".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Format_Address_SingleLine(string ADDRESS1, string ADDRESS2, string ADDRESS3, string SUBURB, string STATE, string POSTCODE, string COUNTRY)
        {
            StringBuilder SINGLELINE = new StringBuilder();


            if (!string.IsNullOrEmpty(ADDRESS1))
            {
                SINGLELINE.Append(ADDRESS1);
            }
            if (!string.IsNullOrEmpty(ADDRESS2))
            {
                if (SINGLELINE.Length > 0)
                    SINGLELINE.Append(" ");

                SINGLELINE.Append(ADDRESS2);
            }
            if (!string.IsNullOrEmpty(ADDRESS3))
            {
                if (SINGLELINE.Length > 0)
                    SINGLELINE.Append(", ");

                SINGLELINE.Append(ADDRESS3);
            }
            if (!string.IsNullOrEmpty(SUBURB))
            {
                if (SINGLELINE.Length > 0)
                    SINGLELINE.Append(", ");
                SINGLELINE.Append(SUBURB);
            }
            if (!string.IsNullOrEmpty(STATE))
            {
                if (!string.IsNullOrEmpty(SUBURB))
                    SINGLELINE.Append(" ");
                else if (SINGLELINE.Length > 0)
                    SINGLELINE.Append(", ");
                SINGLELINE.Append(STATE);
            }
            if (!string.IsNullOrEmpty(POSTCODE))
            {
                if (SINGLELINE.Length > 0)
                    SINGLELINE.Append(" ");
                SINGLELINE.Append(POSTCODE);
            }
            if (!string.IsNullOrEmpty(COUNTRY))
            {
                if (SINGLELINE.Length > 0)
                    SINGLELINE.Append(" ");
                SINGLELINE.Append(COUNTRY);
            }

            return SINGLELINE.ToString();
        }

        /// <summary>
        /// Every non-empty part is joined with ", ", so the same sample gives "A1, A2, Town, ST,
        /// 1234, Land"; when all parts are empty, the result is "".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Format_Address_CommaSeparated(string ADDRESS1, string ADDRESS2, string ADDRESS3, string SUBURB, string STATE, string POSTCODE, string COUNTRY)
        {
            StringBuilder CSV = new StringBuilder();


            if (!string.IsNullOrEmpty(ADDRESS1))
            {
                if (CSV.Length > 0)
                    CSV.Append(", ");

                CSV.Append(ADDRESS1);
            }

            if (!string.IsNullOrEmpty(ADDRESS2))
            {
                if (CSV.Length > 0)
                    CSV.Append(", ");

                CSV.Append(ADDRESS2);
            }
            if (!string.IsNullOrEmpty(ADDRESS3))
            {
                if (CSV.Length > 0)
                    CSV.Append(", ");

                CSV.Append(ADDRESS3);
            }
            if (!string.IsNullOrEmpty(SUBURB))
            {
                if (CSV.Length > 0)
                    CSV.Append(", ");
                CSV.Append(SUBURB);
            }
            if (!string.IsNullOrEmpty(STATE))
            {
                if (CSV.Length > 0)
                    CSV.Append(", ");
                CSV.Append(STATE);
            }
            if (!string.IsNullOrEmpty(POSTCODE))
            {
                if (CSV.Length > 0)
                    CSV.Append(", ");
                CSV.Append(POSTCODE);
            }
            if (!string.IsNullOrEmpty(COUNTRY))
            {
                if (CSV.Length > 0)
                    CSV.Append(", ");
                CSV.Append(COUNTRY);
            }

            return CSV.ToString();
        }

        /// <summary>
        /// Parses with int.TryParse, so null, blank, decimal or out-of-range text all give
        /// _DefaultValue.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int convert_StringToInt(string _StringValue, int _DefaultValue)
        {
            int numVal;
            int returnVal;
            if (int.TryParse(_StringValue, out numVal))
            {
                returnVal = numVal;
            }
            else
            {
                returnVal = _DefaultValue;
            }
            return returnVal;
        }


        /// <summary>
        /// Collects digits and one decimal point that appear after the first '$', stopping at the
        /// first other character. "Total $12.50 due" gives 12.50, "$1,234" stops at the comma and
        /// gives 1, and "$12." gives 12 after the dangling point is trimmed. Text with no '$' or no
        /// digits returns null, and a null STR throws.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static decimal ? ExtractDollarValue(string STR)
        {
            string Pennies = String.Empty;
            bool FoundDollar = false;
            bool FoundPoint = false;
            decimal result;
            for(int i = 0 ; i < STR.Length; ++i)
            {
                char c = STR[i];
                if (c == '$') FoundDollar = true;
                else
                    if (FoundDollar)
                {
                    if (char.IsDigit(c))
                        Pennies += c;
                    else
                        if ((c == '.') && (!FoundPoint))
                    {
                        Pennies += c;
                        FoundPoint = true;
                    }
                    else break;
                }
            }
            if (!String.IsNullOrEmpty(Pennies) && Decimal.TryParse(Pennies.TrimEnd('.'), out result)) return result;

            return null;
        }

        /// <summary>
        /// Same scanning rules as the decimal ExtractDollarValue, but the collected text is parsed
        /// as a double.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static double ? ExtractDollarValue_AsDouble(string STR)
        {
            string Pennies = String.Empty;
            bool FoundDollar = false;
            bool FoundPoint = false;
            double result;
            for (int i = 0; i < STR.Length; ++i)
            {
                char c = STR[i];
                if (c == '$') FoundDollar = true;
                else
                    if (FoundDollar)
                {
                    if (char.IsDigit(c))
                        Pennies += c;
                    else
                        if ((c == '.') && (!FoundPoint))
                    {
                        Pennies += c;
                        FoundPoint = true;
                    }
                    else break;
                }
            }
            if (!String.IsNullOrEmpty(Pennies) && Double.TryParse(Pennies.TrimEnd('.'), out result)) return result;

            return null;
        }

        /// <summary>
        /// Does not stop scanning: each later '$' clears the collected digits and point, and digits
        /// after it are gathered while other characters are skipped. Only text before the first '$'
        /// goes to STR_WITHOUTDOLLAR, which is then trimmed.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static decimal? ExtractDollarValue(string STR, out string STR_WITHOUTDOLLAR)
        {
            // For example, "Widget $1,200.50" sets STR_WITHOUTDOLLAR to "Widget" and returns
            // 1200.50, because the comma is skipped rather than ending the scan.
            string Pennies = STR_WITHOUTDOLLAR = String.Empty;
            bool FoundDollar = false;
            bool FoundPoint = false;
            decimal result;

            for (int i = 0; i < STR.Length; ++i)
            {
                char c = STR[i];
                if (c == '$')
                {
                    FoundDollar = true;
                    FoundPoint = false;
                    Pennies = "";
                }
                else
                    if (FoundDollar)
                {
                    if (char.IsDigit(c))
                        Pennies += c;
                    else
                        if ((c == '.') && (!FoundPoint))
                    {
                        Pennies += c;
                        FoundPoint = true;
                    }
                }
                else STR_WITHOUTDOLLAR += c;
            }
            if (!String.IsNullOrEmpty(STR_WITHOUTDOLLAR)) STR_WITHOUTDOLLAR = STR_WITHOUTDOLLAR.Trim();
            if (!String.IsNullOrEmpty(Pennies) && Decimal.TryParse(Pennies.TrimEnd('.'), out result)) return result;

            return null;
        }


        /// <summary>
        /// Removes every comma before parsing, so "1,234.50" gives 1234.50, while unparsable text
        /// gives _DefaultValue. A null _StringValue throws at Replace.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static decimal convert_StringToDecimal(string _StringValue, decimal _DefaultValue)
        {
            decimal numVal;
            decimal returnVal;
            if (decimal.TryParse(_StringValue.Replace(",", ""), out numVal))
            {
                returnVal = numVal;
            }
            else
            {
                returnVal = _DefaultValue;
            }
            return returnVal;
        }

        //Function having to do with nullable typing
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static object formatDecimalValue(decimal _Value)
        {
            // Zero comes back as an empty string so it shows as blank; any other value comes back
            // boxed as a decimal.
            object result;
            if (_Value != decimal.Zero)
            {
                result = _Value;
            }
            else
            {
                result = "";
            }
            return result;
        }
        //Function having to do with nullable typing
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static object formatDateValue(DateTime _Value)
        {
            // DateTime.MinValue and MaxValue act as "no date" and give an empty string; any other
            // value gives "yyyy-MM-dd".
            object result;
            if (_Value != DateTime.MinValue && _Value != DateTime.MaxValue)
            {
                result = _Value.ToString("yyyy-MM-dd");
            }
            else
            {
                result = string.Empty;
            }
            return result;
        }
        //Function having to do with nullable typing
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static object formatDateTimeValue(DateTime _Value)
        {
            // The T and Z are written as literal characters; the hours come from _Value as given,
            // and no time zone conversion happens here. MinValue and MaxValue give an empty
            // string.
            object result;
            if (_Value != DateTime.MinValue && _Value != DateTime.MaxValue)
            {
                result = _Value.ToString("yyyy-MM-ddTHH:mm:ssZ");       // The Capital Z at the end is the zulu time zone
            }
            else
            {
                result = string.Empty;
            }
            return result;
        }

        //Function having to do with nullable typing
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static object formatTimeValue(DateTime _Value)
        {
            // ToShortTimeString follows the current culture, so the text differs between machines;
            // MinValue and MaxValue give an empty string.
            object result;
            if (_Value != DateTime.MinValue && _Value != DateTime.MaxValue)
            {
                result = _Value.ToShortTimeString();
            }
            else
            {
                result = string.Empty;
            }
            return result;
        }

        //Function having to do with nullable typing
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string formatTimeValue(TimeSpan _Value)
        {
            // Reads only the Hours and Minutes components, so days and seconds are ignored; 1 day
            // 2 hours gives "2 Hours". 45 minutes gives "45 Minutes " with a trailing space, and a
            // zero span gives an empty string.
            string str;
            string result;
            if (_Value.Hours != 0)
            {
                str = string.Format("{0} Hour{1}", _Value.Hours, (_Value.Hours > 1) ? "s" : "");
            }
            else
            {
                str = string.Empty;
            }
            if (_Value.Minutes != 0)
            {
                str = string.Concat(str, string.Format("{0} Minute{1} ", _Value.Minutes, (_Value.Minutes > 1) ? "s" : ""));
            }
            result = str;

            return result;
        }
        //Function having to do with nullable typing
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool validate_EmailAddress(object _EmailAddress)
        {
            // Null or empty input counts as valid, so an absent address passes. Anything else must
            // match the pattern: the local part starts and ends with a letter or digit, the domain
            // labels are followed by dots, and the final label is 2 to 9 letters.
            bool result;
            if (_EmailAddress == null)
            {
                result = true;
            }
            else
            {
                if (_EmailAddress.ToString() != string.Empty)
                {
                    
                        string pattern = @"^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$";
                        Regex regex = new Regex(pattern);
                    result = regex.IsMatch(_EmailAddress.ToString());
                }
                else
                {
                    result = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Text beginning with "{\rtf" goes through the RTF converter. Text containing
        /// "&lt;!DOCTYPE html" anywhere, in any letter case, goes through the HTML converter.
        /// Everything else, including null and whitespace, is returned unchanged.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string clean_Details(string formattedText)
        {
              if (!string.IsNullOrWhiteSpace(formattedText))
            {
                if (formattedText.StartsWith(@"{\rtf"))
                {
                    return Converters.RTFToPlainText(formattedText);
                }
                else if (formattedText.IndexOf("<!DOCTYPE html", StringComparison.OrdinalIgnoreCase) > -1 || formattedText.StartsWith("<!DOCTYPE html"))
                {
                    return Converters.HTMLToPlainText(formattedText);
                }
            }

            return formattedText;
        }

        /// <summary>
        /// Uses the same detection as clean_Details and returns true only when a conversion
        /// happened. htmlRemoved is false after RTF and true after HTML. It is null when the text
        /// was returned as is, which gives callers three distinct outcomes.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool PlainTextDetails(string formattedText, out string plainText, out bool ? htmlRemoved)
        {
            if (!string.IsNullOrWhiteSpace(formattedText))
            {
                if (formattedText.StartsWith(@"{\rtf"))
                {
                    plainText = Converters.RTFToPlainText(formattedText);
                    htmlRemoved = false;
                    return true;
                }
                else if (formattedText.IndexOf("<!DOCTYPE html", StringComparison.OrdinalIgnoreCase) > -1 || formattedText.StartsWith("<!DOCTYPE html"))
                {
                    plainText = Converters.HTMLToPlainText(formattedText);
                    htmlRemoved = true;
                    return true;
                }
            }

            plainText = formattedText;
            htmlRemoved = null;
            return false;
        }

        /// <summary>
        /// Lowercases everything, then capitalises the first letter of each space-separated word.
        /// Runs of spaces collapse to one, and every word is followed by a space, so "hELLO  wORLD"
        /// gives "Hello World ". A null s throws.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string ToProperCase(string s)
        {
            s = s.ToLower();
            string text = "";
            foreach (string text2 in s.Split(new char[]
            {
                ' '
            }))
            {
                if (!string.IsNullOrEmpty(text2))
                {
                    text += char.ToUpper(text2[0]);
                    text = text + text2.Substring(1, text2.Length - 1) + " ";
                }
            }

             return text;
        }

        /// <summary>
        /// Lowercases first, because ToTitleCase leaves words that are entirely upper case
        /// unchanged.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string ToInitialCaps(string strText)
        {            
            return new CultureInfo("en-AU").TextInfo.ToTitleCase(strText.ToLower());
        }

        /// <summary>
        /// Decides purely by whether the install path contains an "\Actfwk\" segment; any exception
        /// while reading the path gives false.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool isActForWebInstallation()
        {
            try
            {
                return installpath.Contains(@"\Actfwk\");
            }
            catch
            {
                return false;
            }

        }

        /// <summary>
        /// Decides purely from the database version's major number.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool UseHTMLDetails()
        {
            return actDB.Version.Major >= 22;
        }

        /// <summary>
        /// Splits on CR and LF with empty entries removed, so blank lines disappear. Each remaining
        /// line becomes one table row from htmlLineTemplate, with strong and em tags rewritten as b
        /// and i. "Hi\r\n\r\nBye" gives two rows, and null or whitespace input gives "".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string FormatHTMLDetails(string plainText)
        {
            string formattedText = "";
            if (string.IsNullOrWhiteSpace(plainText)) return formattedText;

            string[] ss = plainText.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            StringBuilder sb = new StringBuilder();
            foreach (string s in ss)
                sb.Append(string.Format(htmlLineTemplate, s
                                                            .Replace("<strong>", "<b>")
                                                            .Replace("</strong>", "</b>")
                                                            .Replace("<em>", "<i>")
                                                            .Replace("</em>", "</i>").ToString()));

            formattedText = sb.ToString();

            return formattedText;
        }

        /// <summary>
        /// Fetches the delegate list and changes the access level only on entries whose role is the
        /// standard role. The whole list, changed and unchanged entries alike, is then written back
        /// for USER.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void setCalendarPermissions(Act.Framework.Users.User USER, Act.Framework.CalendarDelegates.CalendarAccessLevel ACCESSLEVEL)
        {
            Act.Framework.CalendarDelegates.UserCalendarDelegate[] user_delegates = actfwk.CalendarDelegates.UserDelegateList();

            for (int i = 0; i < user_delegates.Length; i++)
            {
                if (user_delegates[i].RoleID != actfwk.Roles.Role_Standard.RoleID)
                    continue;
                
                user_delegates[i].CalendarAccessLevel = ACCESSLEVEL;
            }

            actfwk.CalendarDelegates.UpdateDelegateAccess(USER.ID, user_delegates);
        }

        /// <summary>
        /// Same as the overload above, but works on the caller's array, whose standard-role entries
        /// are changed in place before the update.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void setCalendarPermissions(Act.Framework.Users.User USER, Act.Framework.CalendarDelegates.CalendarAccessLevel ACCESSLEVEL, Act.Framework.CalendarDelegates.UserCalendarDelegate[] DELEGATEARRAY)
        {
            Act.Framework.CalendarDelegates.UserCalendarDelegate[] user_delegates = DELEGATEARRAY;

            for (int i = 0; i < user_delegates.Length; i++)
            {
                if (user_delegates[i].RoleID != actfwk.Roles.Role_Standard.RoleID)
                    continue;

                user_delegates[i].CalendarAccessLevel = ACCESSLEVEL;
            }

            actfwk.CalendarDelegates.UpdateDelegateAccess(USER.ID, user_delegates);
        }

        /// <summary>
        /// Fetches the delegate list once and passes that same array for every user. After the
        /// first call, its standard-role entries already hold Full, so each later user receives the
        /// same list.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void grantCalendarPermissions(Act.Framework.Users.User[] USERS)
        {
            Act.Framework.CalendarDelegates.UserCalendarDelegate[] delegateArray = actfwk.CalendarDelegates.UserDelegateList();

            for (int i = 0; i < USERS.Length; i++)
            {
                setCalendarPermissions(USERS[i], Act.Framework.CalendarDelegates.CalendarAccessLevel.Full, delegateArray);
            }

        }


        // Detect system regional settings from the system default locale
        [DllImport("kernel32.dll", EntryPoint = "GetSystemDefaultLCID")]
        static extern uint GetSystemDefaultLCID();

        /// <summary>
        /// Builds the culture from the machine's system default locale through the Windows API,
        /// which can differ from the current thread's culture; the LCID is cast to int for the
        /// CultureInfo constructor.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static CultureInfo getSystemRegionalSettings()
        {
            uint defaultLocaleId = GetSystemDefaultLCID();

            return new CultureInfo((int)defaultLocaleId);
        }

        /// <summary>
        /// Rounds to the nearest multiple using Math.Round's default banker's rounding, so halves
        /// go to the even multiple. MRound(7.5, 5) gives 10, since 1.5 rounds to 2, and
        /// MRound(12.5, 5) also gives 10, since 2.5 rounds to 2. A zero _Multiple throws
        /// DivideByZeroException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static decimal MRound(decimal _Value, decimal _Multiple)
        {
            return Math.Round(_Value / _Multiple, 0) * _Multiple;
        }
    }
}
