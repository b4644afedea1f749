using System;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Act.UI;
using System.IO;

namespace IxviVex
{
    /// <summary>
    /// Process-wide logging to a run log file, a separate error file, and in-memory buffers.
    /// Everything is static, so there is one log per process.
    /// </summary>
    public static class Logging
    {

        private static StreamWriter wtr = null;
        private static StreamWriter wtrError = null;

        public static bool WriteToConsole { get; set; } = false;
        public static bool VerboseLogging { get; set; } = false;
        public static bool? DefaultIncludeTimestamp { get; set; } = true;
        public static bool storeCurrentLog { get; set; } = true;
        public static bool storeErrorLog { get; set; } = true;
        public static string Filename { get; private set; }
        private static string FilenameTemplate { get; set; } // this is used to define the path, filename, and extension portions of the log file
        private static string ErrorFilename { get; set; }
        private static string ErrorFilenameTemplate { get; set; } // this is used to define the path, filename, and extension portions of the error file
        public static StringBuilder CurrentLog { get; set; }
        public static StringBuilder ErrorLog { get; set; }
        public static StringBuilder VerboseLog { get; set; }
        public static string currentLine { get; set; } = "";

        public static string ErrorAsHTML
        {
            get
            {
                if (ErrorLog != null && ErrorLog.Length > 0)
                {
                    return "<html><body>" + ErrorLog.ToString().Replace("\r\n", "<br>") + "</body></html>";
                }
                else
                    return "";
            }
        }

        public static bool hasErrors { get => ErrorLog != null && ErrorLog.Length > 0; }

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private static bool? bc = null;
        public static bool? isNewFile { get => bc; set => bc = value; }
        public static bool isLogging { get; set; } = false;

        /// <summary>
        /// Builds the file names from a path such as C:\Logs\App.log. With a timestamp this gives
        /// C:\Logs\App-20240105.log for daily files, or the same name with .HHmmssfff added. The
        /// error file gets the .Error extension, and the wildcard templates are used for cleanup.
        /// </summary>
        public static void SetFilename(string filename, bool DailyLogFiles = false, bool addTimestamp = true)
        {
            var basepath = Path.GetFileNameWithoutExtension(filename);
            var ext = Path.GetExtension(filename);
            var path = Path.GetDirectoryName(filename);
            if (string.IsNullOrEmpty(path))
                path = ".";

            // Ensure directory
            if (!Directory.Exists(path))
                Directory.CreateDirectory(path);

            // get a timestamp if needed
            var timestamp = (addTimestamp) ? ((DailyLogFiles) ? "-" + DateTime.Now.ToString("yyyMMdd") : "-" + DateTime.Now.ToString("yyyMMdd.HHmmssfff")) : string.Empty; 

            // set the filenames
            FilenameTemplate = basepath + "*" + ext; // for cleaning up
            // Uses a literal backslash, so the result is a Windows-style path.
            Filename = path + "\\" + basepath + timestamp + ext;
            ErrorFilenameTemplate = basepath + "*.Error"; // for cleaning up
            ErrorFilename = path + "\\" + basepath + timestamp + ".Error";
            Console.WriteLine("Log file: " + Filename);
        }

        /// <summary>
        /// Requires Filename to be set, here or by an earlier SetFilename call; otherwise building
        /// the FileInfo throws. A file name given here always gets a per-run timestamp.
        /// </summary>
        public static void StartLogging(string fileName = null, bool OverwriteFile = false, int? CleanUpOlderThan = null)
        {
            if (!string.IsNullOrWhiteSpace(fileName))
                SetFilename(fileName, addTimestamp: true);

            // start a new log for the current run
            CurrentLog = new StringBuilder();
            // Resetting the buffers discards any errors and verbose text held from an earlier run.
            ErrorLog = new StringBuilder();
            VerboseLog = new StringBuilder();

            // ensure directory
            var fi = new FileInfo(Filename);
            var directory = fi.DirectoryName;

            if (!Directory.Exists(directory))
                Directory.CreateDirectory(directory);

            // see if we are creating a new file
            isNewFile = (!File.Exists(Filename) | OverwriteFile);

            // create the file writer
            wtr = new StreamWriter(Filename, append: !OverwriteFile);
            // AutoFlush makes each write reach the disk right away, so the log survives a crash.
            wtr.AutoFlush = true;
            isLogging = true;

            // Cleanup only runs when a day count is given; zero removes every matching file
            // created before now.
            if (CleanUpOlderThan != null)
                CleanupLogFiles(CleanUpOlderThan ?? 0);
        }

        public static void EndLogging(int? CleanUpOlderThan = null)
        {
            if (wtr != null)
            {
                wtr.Close();
                wtr = null;
            }
            if (wtrError != null)
            {
                wtrError.Close();
                wtrError = null;
            }
            if (CleanUpOlderThan != null)
                CleanupLogFiles(CleanUpOlderThan??0);

            isLogging = false;
        }

        /// <summary>
        /// The cleanup uses the filenames and templates from the last SetFilename call.
        /// </summary>
        public static void CleanupLogFiles(int OlderThanDays)
        {
            RemoveLogFiles(Filename, FilenameTemplate, OlderThanDays);
            RemoveLogFiles(ErrorFilename, ErrorFilenameTemplate, OlderThanDays);
        }

        private static void RemoveLogFiles(string currentLogFilename, string logFileNameTemplate, int OlderThanDays)
        {
            if (!string.IsNullOrWhiteSpace(logFileNameTemplate))
            {
                var countDeleted = 0;

                var fi = new FileInfo(currentLogFilename);
                var path = fi.DirectoryName;
                var dInfo = new DirectoryInfo(path);
                // The template's wildcard is prefixed only by the base name, so other files that
                // begin with the same name are also removed.
                var files = dInfo.GetFiles(logFileNameTemplate, SearchOption.TopDirectoryOnly);

                // define the cut-off date for deleting files
                var cutOffDate = DateTime.UtcNow.AddDays(OlderThanDays * -1);

                // delete any files that are too old
                foreach (var file in files)
                {
                    // Checks the creation time, not the last write time, so an appended file ages
                    // from when it was first made.
                    if (file.CreationTimeUtc < cutOffDate)
                    {
                        try
                        {
                            // A file that cannot be deleted, such as one still open, is skipped
                            // and retried at the next cleanup.
                            file.Delete();
                            countDeleted++;
                        }
                        catch
                        {
                            // don't need to do anything, we can just leave it for next time
                        }
                    }
                }

                // log if we did anything
                if (countDeleted > 0)
                    WriteLine($"{countDeleted} past log file{((countDeleted==1)?"":"s")} deleted");
            }
        }

        /// <summary>
        /// While a line is partly written with Write, later pieces are not stamped, so a timestamp
        /// appears only at the start of each line.
        /// </summary>
        private static string formatText(string text, bool? timestamped)
        {
            // we might not want to stamp lines that are being added to an existing line
            if (!string.IsNullOrWhiteSpace(currentLine))
            {
                return text;
            }
            // if we are including a timestamp
            else if (timestamped == true || (timestamped == null && (DefaultIncludeTimestamp == true)))
            {
                // Example prefix: "05-01-2024 14:03:09 -" followed by a tab.
                var timestamp = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") + " -\t";
                return timestamp + text;
            }
            else
                return text;
        }

        /// <summary>
        /// The error file is opened lazily on the first error and appended to. It is only created
        /// if SetFilename has run.
        /// </summary>
        public static void WriteError(string text, bool? timestamped = null)
        {
            if (wtrError == null && !string.IsNullOrWhiteSpace(ErrorFilename))
            {
                wtrError = new StreamWriter(ErrorFilename, append: true);
                wtrError.AutoFlush = true;
            }

            var formattedText = formatText(text, timestamped);

            // store in memory log if we are
            if (storeErrorLog && ErrorLog != null)
                ErrorLog.AppendLine(text);

            // write to console if asked to
            if (WriteToConsole)
                Console.Out.WriteLine("*" + text);

            if (wtrError != null)
                wtrError.WriteLine(text);
        }

        /// <summary>
        /// Write does not end the line, and it records the text in currentLine so that continuation
        /// pieces stay unstamped.
        /// </summary>
        public static void Write(string text, bool? timestamped = null, bool? isError = false, bool? isVerbose = false)
        {
            var formattedText = formatText(text, timestamped);

            // always store verbose messages to the verbose log
            if (isVerbose ?? false)
                VerboseLog?.Append(formattedText);

            // don't write to log file if it's verbose, and we don't need to, or if it's not verbose
            if (wtr != null && (((isVerbose ?? false) && VerboseLogging) || !(isVerbose ?? false)))
            {
                wtr.Write(formattedText);
                currentLine += formattedText;
            }

            // store in memory log if we are
            if (storeCurrentLog && CurrentLog != null)
                CurrentLog.Append(formattedText);

            // create seperate error log if needed
            if (isError ?? false)
                WriteError(text, timestamped);

            // write to console if asked to
            if (WriteToConsole)
                Console.Out.Write(text);
        }

        /// <summary>
        /// Ending a line clears currentLine, so the next line is stamped again. toConsole set to
        /// false suppresses console output even when WriteToConsole is on.
        /// </summary>
        public static void WriteLine(string text, bool? timestamped = null, bool includeInCurrentLog = true, bool? isError = false, bool? isVerbose = false, bool? toConsole = null)
        {
            var formattedText = formatText(text, timestamped);

            var write = (isVerbose != true) || (isVerbose == true && VerboseLogging == true);

            // always store verbose messages to the verbose log
            if (isVerbose ?? false)
                VerboseLog?.AppendLine(formattedText);

            // don't write to log file if it's verbose, and we don't need to, or if it's not verbose
            if (wtr != null && write)
            {
                wtr.WriteLine(formattedText);
                currentLine = "";
            }

            // store in memory log if we are
            if (storeCurrentLog && CurrentLog != null && includeInCurrentLog)
                CurrentLog.AppendLine(formattedText);

            // create seperate error log if needed
            if (isError ?? false)
                WriteError(text, timestamped);

            // write to console optionally
            if (toConsole != false)
            {
                // write to console if asked to
                if (WriteToConsole || toConsole == true)
                    Console.Out.WriteLine(text);
            }
        }

        public static void WriteLine()
        {
            // An explicit false stops a timestamp from appearing on the blank line.
            WriteLine("", false);
        }

        /// <summary>
        /// Exceptions always go to the error log as well, whether or not isError is set.
        /// </summary>
        public static void WriteLine(Exception ex, bool timestamped = true, bool includeStackTrace = false)
        {
            if (wtr != null)
            {
                wtr.WriteLine(formatText(InnerExceptionMessage(ex), timestamped));
            }

            // store in memory log if we are
            if (storeCurrentLog && CurrentLog != null)
            {
                CurrentLog.AppendLine(formatText(InnerExceptionMessage(ex), timestamped));
            }

            // create seperate error log if needed
            if (includeStackTrace)
                WriteError(formatText(InnerExceptionMessage(ex) + Environment.NewLine + ex.StackTrace, timestamped));
            else
                WriteError(formatText(InnerExceptionMessage(ex), timestamped));

            // write to console
            if (WriteToConsole)
            {
                Console.Out.WriteLine(InnerExceptionMessage(ex));
                if (includeStackTrace)
                    Console.Out.WriteLine(ex.StackTrace);
            }
        }

        /// <summary>
        /// Takes no timestamp, so it can follow a Write on the same line, for example "Saving... -
        /// successful".
        /// </summary>
        public static void Successful()
        {
            WriteLine(" - successful", false);
        }
        public static void Cancelled()
        {
            WriteLine(" - cancelled", false);
        }
        public static void Failed(Exception ex = null)
        {
            if (ex != null)
                WriteLine(" - failed: " + InnerExceptionMessage(ex), false);
            else
                WriteLine(" - failed", false);
        }

        /// <summary>
        /// Leaves out the generic aggregate message and blank messages. Returns an empty string for
        /// null.
        /// </summary>
        public static string InnerExceptionMessage(Exception ex, bool includeExceptionTypes = true)
        {
            // output all the exceptions from the inner to outer
            StringBuilder sb = new StringBuilder();
            if (ex != null)
            {
                if (!String.IsNullOrWhiteSpace(ex.Message) && ex.Message != "One or more errors occurred.")
                    sb.AppendLine(ex.Message);
                if (ex.InnerException != null)
                {
                    var msg = InnerExceptionRecursive(ex.InnerException, includeExceptionTypes);
                    if (!String.IsNullOrWhiteSpace(msg))
                        sb.AppendLine(msg);
                }
            }
            return sb.ToString();
        }

        private static string InnerExceptionRecursive(Exception ex, bool includeExceptionTypes = true)
        {
            // output all the exceptions from the inner to outer
            StringBuilder sb = new StringBuilder();
            if (!String.IsNullOrWhiteSpace(ex.Message) && ex.Message != "One or more errors occurred.")
                sb.AppendLine(ex.Message);
            // Inner messages appear before the outer ones. Each inner message is prefixed with its
            // exception type when includeExceptionTypes is true.
            if (ex != null && ex.InnerException != null)
            {
                var msg = InnerExceptionRecursive(ex.InnerException, includeExceptionTypes);
                if (!String.IsNullOrWhiteSpace(msg))
                {
                    if (includeExceptionTypes)
                        sb.AppendLine("(" + ex.InnerException.GetType().ToString() + ") " + msg);
                    else
                        sb.AppendLine(msg??"");
                }
                    
            }
                
            return sb.ToString();
        }
    }
}
