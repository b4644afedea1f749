/*
 * Keeps a process-wide log and sends each message to up to four places: a main log file, an error
 * file opened on demand, in-memory StringBuilders (CurrentLog, ErrorLog, VerboseLog) and the
 * console. SetFilename works out the file names and the wildcard templates used for cleanup.
 * StartLogging creates the buffers and opens the main file, the Write, WriteLine and WriteError
 * methods pass each message to those outputs, and EndLogging closes the files. All state is static
 * and shared; formatText reads currentLine, which Write extends and WriteLine clears, so a
 * timestamp appears only at the start of a line.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;

namespace IxviVex
{
    public static class Logging
    {
        /// <summary>
        /// Sets the defaults: console echo and verbose output off, timestamps on, both in-memory
        /// logs enabled. The buffers stay null until StartLogging runs, so earlier writes reach
        /// only the console and, once a filename is set, the error file.
        /// </summary>
        static Logging()
        {
            WriteToConsole = false;
            VerboseLogging = false;
            DefaultIncludeTimestamp = true;
            storeCurrentLog = true;
            storeErrorLog = true;

            wtr = null;
            wtrError = null;
            isNewFile = null;
            isLogging = false;
            currentLine = "";
        }

        #region VARIABLES

        /// <summary>
        /// Main log writer. It is non-null only between StartLogging and EndLogging, and every
        /// writer method checks it before writing to the file.
        /// </summary>
        private static StreamWriter wtr;
        /// <summary>
        /// Error log writer. It is opened by the first WriteError after a filename is set and
        /// closed by EndLogging.
        /// </summary>
        private static StreamWriter wtrError;
        public static string Filename { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        private set; }
        /// <summary>
        /// Wildcard pattern such as run*.txt that RemoveLogFiles uses to find earlier main log
        /// files in the same directory.
        /// </summary>
        private static string FilenameTemplate { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        private static string ErrorFilename { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        private static string ErrorFilenameTemplate { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        public static bool WriteToConsole { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        public static bool VerboseLogging { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        /// <summary>
        /// formatText reads this when a caller passes null for timestamped. Only the value true
        /// enables timestamps, so setting it to null behaves like false.
        /// </summary>
        public static bool? DefaultIncludeTimestamp { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        public static bool storeCurrentLog { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        public static bool storeErrorLog { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        /// <summary>
        /// Receives every message written through Write and the WriteLine overloads (when
        /// storeCurrentLog is on), including verbose lines even when VerboseLogging is off.
        /// </summary>
        public static StringBuilder CurrentLog { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        public static StringBuilder ErrorLog { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        /// <summary>
        /// Collects verbose text whatever VerboseLogging is set to, so verbose output can be read
        /// here even when it is kept out of the file.
        /// </summary>
        public static StringBuilder VerboseLog { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        /// <summary>
        /// Wraps the whole error log in a resizable textarea for embedding in an HTML page. Only
        /// '&lt;' is replaced with &amp;lt;; every other character passes through unchanged.
        /// Returns an empty string when nothing was stored or StartLogging has not run.
        /// </summary>
        public static string ErrorAsHTML
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                if (ErrorLog != null && ErrorLog.Length > 0)
                {
                    return string.Concat("<textarea type='text' style='width:100%;height:200px;overflow: auto;resize:vertical;'>", ErrorLog?.ToString().Replace("<", "&lt;"), "</textarea>");
                }
                else
                    return "";
            }
        }
        /// <summary>
        /// Holds the text written by Write since the last WriteLine. formatText treats any
        /// non-whitespace content as a line already begun and adds no timestamp.
        /// </summary>
        public static string currentLine { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        /// <summary>
        /// Reflects only what was stored in ErrorLog, so it stays false when storeErrorLog is off,
        /// even if errors went to the error file.
        /// </summary>
        public static bool hasErrors { [MethodImpl(MethodImplOptions.NoInlining)] get => ErrorLog != null && ErrorLog.Length > 0; }
        /// <summary>
        /// StartLogging sets this to true when the file did not exist before or is being
        /// overwritten; it is null until then.
        /// </summary>
        public static bool? isNewFile { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        /// <summary>
        /// Set by StartLogging and cleared by EndLogging. The writer methods test wtr, not this
        /// flag.
        /// </summary>
        public static bool isLogging { [MethodImpl(MethodImplOptions.NoInlining)]
        get; [MethodImpl(MethodImplOptions.NoInlining)]
        set; }
        #endregion

        #region START STOP CLEANUP
        /// <summary>
        /// Sets the filename to be used for all log file entries.
        /// </summary>
        /// <param name="filename">A string representing the filename / path for the log file entries.</param>
        /// <param name="DailyLogFiles">A boolean that defines whether the log file should be separated into daily files.</param>
        /// <param name="addTimestamp">A boolean that defines whether the log filename gets an automatic timestamp appended to it.</param>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void SetFilename(string filename, bool DailyLogFiles = false, bool addTimestamp = true)
        {
            // A bare file name gives an empty directory, so the current directory is used instead.
            string dir = Path.GetDirectoryName(filename);
            if (string.IsNullOrEmpty(dir))
                dir = ".";

            // CreateDirectory also creates any missing parent folders in the path.
            bool createDir = !Directory.Exists(dir);
            if (createDir)
                Directory.CreateDirectory(dir);

            string fNameMain = Path.GetFileNameWithoutExtension(filename);

            string ext = Path.GetExtension(filename);
            // With DailyLogFiles the stamp has day resolution, so every run on the same day gets
            // the same name and, because StartLogging appends, they share one file. Otherwise the
            // per-second stamp gives each run its own file.
            string dt = !addTimestamp ? string.Empty
                        : (DailyLogFiles
                          ? $"_{DateTime.Now.ToString("yyyy-MM-dd")}"
                          : $"_{DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss")}");

            // Example: "logs/run.txt" with the default arguments gives "logs" + separator + "run_"
            // + a yyyy-MM-dd_HH-mm-ss stamp + ".txt".
            Filename = dir + Path.DirectorySeparatorChar + fNameMain + dt + ext;
            // The template leaves out the stamp, so it matches the files of every earlier run that
            // used the same base name and extension.
            FilenameTemplate = fNameMain + "*" + ext;

            // The error names keep the main base name but always end in "_Error.log", whatever the
            // main extension is.
            ErrorFilenameTemplate = fNameMain + "*_Error.log";
            ErrorFilename = dir + Path.DirectorySeparatorChar + fNameMain + dt + "_Error.log";
            // Printed whatever WriteToConsole is set to.
            Console.WriteLine("Logging to: " + Filename);
            return;
        }
        /// <summary>
        /// Immediately starts the logging engine.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void StartLogging(string fileName = null, bool OverwriteFile = false, int? CleanUpOlderThan = null)
        {
            // A fileName given here always gets a per-second stamp. Without one, Filename must
            // already be set by SetFilename, because the FileInfo below is built from it.
            if (!string.IsNullOrWhiteSpace(fileName))
                SetFilename(fileName, false, true);
            // Each start replaces the buffers and discards anything stored in a previous session.
            CurrentLog = new StringBuilder();
            ErrorLog = new StringBuilder();
            VerboseLog = new StringBuilder();

            FileInfo fi = new FileInfo(Filename);
            string dir = fi.DirectoryName;

            if (!Directory.Exists(dir))
                Directory.CreateDirectory(dir);
            // Checked before the writer is opened, because opening the StreamWriter creates the
            // file.
            isNewFile = !File.Exists(Filename) | OverwriteFile;
            // The second argument is the append flag, so existing content is kept unless
            // OverwriteFile is set.
            wtr = new StreamWriter(Filename, !OverwriteFile);
            // AutoFlush pushes each write through to the file immediately, so its contents stay
            // current without an explicit flush.
            wtr.AutoFlush = true;
            isLogging = true;

            // Cleanup runs after the writer is open, so its deletion summary is recorded in the
            // new log.
            if (CleanUpOlderThan != null)
                CleanupLogFiles(CleanUpOlderThan.Value);
        }

        /// <summary>
        /// This function should be called after the process has ended. 
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void EndLogging(int? CleanUpOlderThan = null)
        {
            // The writers are set to null so later Write calls skip the file. A later WriteError
            // reopens the error file, because ErrorFilename is still set.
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
            // Cleanup runs after both files are closed, so its summary line reaches only
            // CurrentLog and the console.
            if (CleanUpOlderThan != null)
                CleanupLogFiles(CleanUpOlderThan.Value);

            isLogging = false;
            return;
        }

        /// <summary>
        /// Cleans up after the process has finished
        /// </summary>
        /// <param name="OlderThanDays">An integer denoting the number of days a logfile is allowed to be 
        /// older than before it is deleted. If 0 is supplied, everything will be deleted.</param>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void CleanupLogFiles(int OlderThanDays)
        {
            // Main files are cleaned first, then error files, each matched by its own template in
            // the directory of its own current file.
            RemoveLogFiles(Filename, FilenameTemplate, OlderThanDays);
            RemoveLogFiles(ErrorFilename, ErrorFilenameTemplate, OlderThanDays);

            return;
        }

        /// <summary>
        /// Handles removal of log files (main & error).
        /// 
        /// Called from: <code>Logging::CleanupLogFiles()</code>
        /// </summary>
        /// <param name="currentLogFilename">A <code>string</code> containing the current log filename</param>
        /// <param name="logFileNameTemplate">A <code>string</code> containing the template to use when looking for other log files.
        /// It exludes the date/time stamp.</param>
        /// <param name="OlderThanDays">An <code>integer</code> denoting the number of days a logfile is allowed to be 
        /// older than before it is deleted. If 0 is supplied, everything will be deleted.</param>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void RemoveLogFiles(string currentLogFilename, string logFileNameTemplate, int OlderThanDays)
        {
            // The templates are set together with the filenames in SetFilename, so this returns
            // early for calls made before any filename exists.
            bool templateEmpty = string.IsNullOrWhiteSpace(logFileNameTemplate);
            bool cont = !templateEmpty;
            if (!cont)
                return;

            int cnt = 0;
            FileInfo fi = new FileInfo(currentLogFilename);
            string dir = fi.DirectoryName;
            DirectoryInfo di = new DirectoryInfo(dir);
            // Searches only the folder of the current log, not its subfolders.
            FileInfo[] logFilenames = di.GetFiles(logFileNameTemplate, SearchOption.TopDirectoryOnly);
            DateTime dtNow = DateTime.UtcNow;
            // Cutoff example: OlderThanDays 7 puts the cutoff seven days before now. With 0 the
            // cutoff is now, so every matching file created earlier qualifies, including the
            // current one. A negative value moves the cutoff into the future.
            DateTime dt = dtNow.AddDays(-OlderThanDays);

            foreach (FileInfo fileInfo in logFilenames)
            {
                // Age is judged by creation time, not last write, so a daily file that is appended
                // to all day ages from the moment it was created.
                bool isOld = fileInfo.CreationTimeUtc < dt;
                if (!isOld)
                    continue;

                // A file that cannot be deleted is skipped silently and is not counted.
                try
                {
                    fileInfo.Delete();
                    cnt = cnt + 1;
                }
                catch
                {
                    continue;
                }
            }
            // The summary goes through WriteLine and follows its timestamp and console rules: cnt
            // 1 gives "1 old log file deleted", cnt 3 gives "3 old log files deleted".
            if (cnt > 0)
                WriteLine($"{cnt} old log file{(cnt == 1 ? "" : "s")} deleted");

            return;
        }
        #endregion

        /// <summary>
        /// Decides whether a message gets a timestamp prefix. Every writer calls it before writing.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static string formatText(string text, bool? timestamped)
        {
            // Despite its name, firstLine is true when currentLine already holds text, meaning a
            // line has been started, so the text continues that line unprefixed.
            bool firstLine = !string.IsNullOrWhiteSpace(currentLine);
            if (firstLine)
                return text;

            // Example: timestamped null with DefaultIncludeTimestamp true gives a stamp; an
            // explicit false suppresses it whatever the default is.
            bool ts = timestamped == true || (timestamped == null && DefaultIncludeTimestamp == true);
            if (ts)
            {
                // Uses local time, giving a prefix such as "yyyy-MM-dd HH:mm:ss - ".
                string formatted = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - ";
                return formatted + text;
            }
            else
                return text;
        }

        #region WRITERS

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void WriteError(string text, bool? timestamped = null)
        {
            // The error file is opened lazily on the first error, and only once a filename has
            // been set. Opening in append mode keeps errors already recorded in a file with the
            // same name.
            bool openStream = wtrError == null && !string.IsNullOrWhiteSpace(ErrorFilename);
            if (openStream)
            {
                wtrError = new StreamWriter(ErrorFilename, true);
                wtrError.AutoFlush = true;
            }

            string formattedText;
            formattedText = formatText(text, timestamped);
            // ErrorLog, the error file and the console receive the text exactly as passed, without
            // a timestamp prefix.
            bool storeLine = storeErrorLog & ErrorLog != null;
            if (storeLine)
                ErrorLog.AppendLine(text);

            // The console copy gets an "ERR: " prefix and appears only when WriteToConsole is on.
            if (WriteToConsole)
                Console.Out.WriteLine("ERR: " + text);

            if (wtrError != null)
                wtrError.WriteLine(text);
        }
        /// <summary>
        /// Writes text with no line ending. Each piece is added to currentLine, so later pieces
        /// join the same line without new timestamps until WriteLine ends it.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Write(string text, bool? timestamped = null, bool? isError = false, bool? isVerbose = false)
        {
            string formattedText = formatText(text, timestamped);
            // VerboseLog is created only in StartLogging, so verbose output before then is not kept.
            if (isVerbose == true)
                VerboseLog?.Append(formattedText);

            bool shouldWrite = wtr != null;
            if (shouldWrite)
            {
                // Verbose text reaches the file only when VerboseLogging is on; other text always
                // reaches it while the file is open.
                if (isVerbose == true && VerboseLogging)
                {
                    wtr.Write(formattedText);
                    currentLine += formattedText;
                }
                else if (isVerbose != true)
                {
                    wtr.Write(formattedText);
                    currentLine += formattedText;
                }
            }
            // CurrentLog gets the formatted text whether or not it is verbose.
            bool storeLine = storeCurrentLog && CurrentLog != null;
            if (storeLine)
                CurrentLog.Append(formattedText);

            // The unformatted text is passed on, so the error outputs hold a separate copy of the
            // message.
            if (isError == true)
                WriteError(text, timestamped);

            // The console gets the raw text with no timestamp, verbose text included.
            if (WriteToConsole)
                Console.Out.Write(text);
        }
        /// <summary>
        /// Sends text to the same outputs as Write, but ends the line.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void WriteLine(string text, bool? timestamped = null, bool includeInCurrentLog = true,
                                     bool? isError = false, bool? isVerbose = false, bool? toConsole = null)
        {
            string formattedText = formatText(text, timestamped);
            if (isVerbose == true)
                VerboseLog?.AppendLine(formattedText);

            bool shouldWrite = wtr != null;
            if (shouldWrite)
            {
                if (isVerbose == true && VerboseLogging)
                {
                    wtr.WriteLine(formattedText);
                    // Clearing currentLine makes the next message start a new, timestamped line. A
                    // suppressed verbose line leaves currentLine as it was.
                    currentLine = "";
                }
                else if (isVerbose != true)
                {
                    wtr.WriteLine(formattedText);
                    currentLine = "";
                }
            }

            // includeInCurrentLog lets a caller keep a line in the file but out of CurrentLog.
            bool storeLine = (storeCurrentLog && CurrentLog != null) & includeInCurrentLog;
            if (storeLine)
                CurrentLog.AppendLine(formattedText);

            if (isError == true)
                WriteError(text, timestamped);

            // toConsole false suppresses console output, true forces it even when WriteToConsole
            // is off, and null follows WriteToConsole.
            if (toConsole != false)
            {
                if (WriteToConsole || toConsole == true)
                    Console.Out.WriteLine(text);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void WriteLine()
        {
            // Ends the current line with nothing added and no timestamp.
            WriteLine("", false);
        }

        /// <summary>
        /// Logs an exception's message chain to the main file and CurrentLog, and always to the
        /// error outputs. It leaves currentLine unchanged.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void WriteLine(Exception ex, bool timestamped = true, bool includeStackTrace = false)
        {
            string formattedText = formatText(InnerExceptionMessage(ex), timestamped);
            bool shouldWrite = wtr != null;
            if (shouldWrite)
            {
                wtr.WriteLine(formattedText);
            }

            bool storeLine = storeCurrentLog && CurrentLog != null;
            if (storeLine)
                CurrentLog.AppendLine(formattedText);

            // The stack trace goes only to the error outputs, never to the main file or
            // CurrentLog.
            if (includeStackTrace)
                WriteError(formattedText + Environment.NewLine + ex.StackTrace, null);
            else
                WriteError(formattedText, null);

            bool toConsole = WriteToConsole;
            if (toConsole)
            {
                // The console shows the message chain with exception types but without the
                // timestamp.
                Console.Out.WriteLine(InnerExceptionMessage(ex, true));
                if (includeStackTrace)
                    Console.Out.WriteLine(ex.StackTrace);
            }
        }
        #endregion

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Successful()
        {
            // Fixed end-of-run lines are written without a timestamp.
            WriteLine("BACK OFF MAN!! I'M A SCIENTIST!", false);
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Cancelled()
        {
            WriteLine("USER ESCAPED BY THEIR OWN DEVICES!", false);
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Failed(Exception ex = null)
        {
            bool hasException = ex != null;
            if (hasException)
            {
                // The message is built from the exception chain through InnerExceptionMessage.
                WriteLine($"We're doomed! : {InnerExceptionMessage(ex)}", false);
            }
            else
                WriteLine("We're doomed!", false);

            return;
        }

        /// <summary>
        /// Get the inner exception message recursively.
        /// 
        /// Called from:
        /// <code>Logging::Failed()</code>
        ///  <code>Logging::WriteLine()</code> 
        /// </summary>
        /// <param name="ex">An <code>exception</code> object</param>
        /// <param name="includeExceptionTypes">A <code>boolean</code> indicating if the exception type should be included in the output text</param>
        /// <returns>A <code>string</code> containing the inner exception messages (missing any stack traces)</returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string InnerExceptionMessage(Exception ex, bool includeExceptionTypes = true)
        {
            // A null exception gives an empty string.
            StringBuilder sb = new StringBuilder();
            bool hasException = ex != null;
            if (!hasException)
                return sb.ToString();

            // The message is skipped when it is blank or equals the exception's full type name.
            bool showMessage = !string.IsNullOrWhiteSpace(ex.Message) && ex.Message != ex.GetType().ToString();
            if (showMessage)
                sb.AppendLine(ex.Message);

            if (ex.InnerException != null)
            {
                // The chain below the top exception is handed to InnerExceptionRecursive, which
                // returns an empty result when no level has a message to show.
                string innerEx = InnerExceptionRecursive(ex.InnerException, includeExceptionTypes);
                bool hasInner = !string.IsNullOrWhiteSpace(innerEx);
                if (hasInner)
                    sb.AppendLine(innerEx);
            }
            string msg = sb.ToString();

            return msg;
        }

        /// <summary>
        /// Recursively retrieve Inner Exception Message
        /// 
        /// Called From: <code>Logging::InnerExceptionMessage()</code>
        /// </summary>
        /// <param name="ex">An exception</param>
        /// <param name="includeExceptionTypes">Whether to include the exception types in the output</param>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static string InnerExceptionRecursive(Exception ex, bool includeExceptionTypes = true)
        {
            // Each level adds its own message, then its inner level's text. When
            // includeExceptionTypes is set, the inner text is labelled with the inner type. For
            // A→B→C this gives A's message, B's message, then "C-type : C's message", so the first
            // two levels never show their types.
            StringBuilder sb = new StringBuilder();
            string innerException = null;

            bool showMessage = !string.IsNullOrWhiteSpace(ex.Message) && ex.Message != ex.GetType().ToString();
            if (showMessage)
                sb.AppendLine(ex.Message);

            bool hasInnerEx = ex != null && ex.InnerException != null;
            if (hasInnerEx)
            {
                innerException = InnerExceptionRecursive(ex.InnerException, includeExceptionTypes);
                if (!string.IsNullOrWhiteSpace(innerException))
                {
                    // The label names the inner exception, whose text was just returned by the
                    // recursive call.
                    if (includeExceptionTypes)
                        sb.AppendLine($"{ex.InnerException.GetType().ToString()} : {innerException}");
                    else
                        sb.AppendLine(innerException ?? "");
                }
            }

            string msg = sb.ToString();
            return msg;
        }
    }
}
