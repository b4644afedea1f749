/*
 * Gives the rest of PrinoLioDesktop one-line static helpers that each take their arguments as
 * object, cast them to a concrete string, file-system, Act framework, MessageMedia, WinForms, WPF
 * or add-in type, and forward one member call or field access. Because arguments arrive as object,
 * the cast in each helper is where a wrong argument type shows up, as an InvalidCastException, and
 * a null argument usually fails at the member access that follows. Every helper is marked
 * NoInlining, so the JIT keeps each one as its own call frame. No helper keeps state of its own.
 * The only class data they read are the static instance field and the settings field of an
 * instance; the setters write straight into the objects they are given.
 */
#pragma warning disable IDE1006 // Naming Styles
#pragma warning disable IDE0003 // Name can be simplified
#pragma warning disable IDE0007 // Use implicit type
#pragma warning disable IDE0018 // Inline variable declaration
#pragma warning disable IDE0044 // Add readonly modifier
#pragma warning disable IDE0051 // Remove unused private members
#pragma warning disable IDE0059 // Unnecessary assignment of a value
#pragma warning disable IDE0060 // Remove unused parameter
#pragma warning disable IDE1006 // Naming Styles
#pragma warning disable CA1416 // Validate platform compatibility
#pragma warning disable CS0162 // Unreachable code detected
#pragma warning disable CS8321 // The local function is declared but never used
namespace IxviVex.SMS
{
    using System;
    using System.IO;
    using System.Runtime.CompilerServices;
    using System.Text;

    internal partial class PrinoLioDesktop
    {
        /// <summary>
        /// char.IsDigit accepts any Unicode decimal digit, so full-width or Arabic-Indic digits
        /// also return true, not only '0' to '9'.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool IsDigit(char value) => char.IsDigit(value);

        /// <summary>
        /// The cast requires an Act PhoneNumber; any other object throws InvalidCastException
        /// before CountryCode is read.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int GetCountryCode(object phoneNumber) => ((Act.Framework.Phones.PhoneNumber)phoneNumber).CountryCode;

        /// <summary>
        /// StartsWith(string) compares using the current culture, so results can differ between
        /// culture settings; a null prefix throws ArgumentNullException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool StringStartsWith(object text, object prefix) => ((string)text).StartsWith((string)prefix);

        /// <summary>
        /// Length counts UTF-16 code units, so a character outside the Basic Multilingual Plane
        /// counts as two.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int GetStringLength(object text) => ((string)text).Length;

        /// <summary>
        /// Returns the tail from start to the end, e.g. "+61412" from 1 gives "61412"; start equal
        /// to the length gives an empty string, and a negative start or one past the length throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object SubstringFrom(object text, int start) => ((string)text).Substring(start);

        /// <summary>
        /// Reads the class's static instance field as object and creates nothing, so callers get
        /// whatever that field currently holds.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetInstance() => instance;

        /// <summary>
        /// Reads the settings field of the given PrinoLioDesktop; combined with GetInstance this
        /// reaches the current object's settings.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetSettings(object desktop) => ((PrinoLioDesktop)desktop).settings;

        /// <summary>
        /// Casts to Settings as resolved from this namespace, a different type from the
        /// IxviVex.Properties.Settings that the field-name getters below take, so the two settings
        /// objects cannot be swapped.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetSecret(object settings) => ((Settings)settings).secret;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void HideShowCheckForReplies(bool visible)
        {
            // Passes the flag straight on to GlobalToolbar.hideShowCheckForReplies with no check
            // of its own.
            GlobalToolbar.hideShowCheckForReplies(visible);
        }

        /// <summary>
        /// Reads installpath from an ActLibrary as is; nothing here checks that the path exists,
        /// which FileExists or DirectoryExists can do afterwards.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetInstallPath(object library) => ((ActLibrary)library).installpath;

        /// <summary>
        /// File.Exists never throws. It returns false for null, empty or malformed paths, for paths
        /// the caller cannot access, and for directories.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool FileExists(object path) => File.Exists((string)path);

        /// <summary>
        /// Returns the path of the special folder chosen by the enum value for the current user; no
        /// directory is created here.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetFolderPath(Environment.SpecialFolder folder) => Environment.GetFolderPath(folder);

        /// <summary>
        /// Like FileExists, Directory.Exists returns false instead of throwing on bad paths, and it
        /// returns false for a path that names a file.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool DirectoryExists(object path) => Directory.Exists((string)path);

        /// <summary>
        /// Directory.CreateDirectory creates every missing parent folder and returns the
        /// DirectoryInfo. If the folder already exists it just returns it, so a prior
        /// DirectoryExists check is not required.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object CreateDirectory(object path) => Directory.CreateDirectory((string)path);

        /// <summary>
        /// Fills placeholders {0} and {1}, e.g. "{0}-{1}" with "A" and 7 gives "A-7". A format that
        /// refers to {2} throws FormatException, and a null format throws ArgumentNullException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object FormatTwo(object format, object first, object second) => string.Format((string)format, first, second);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetActDatabase(object framework) => ((Act.Framework.ActFramework)framework).ActDatabase;

        /// <summary>
        /// The cast requires an ActDatabaseManager; any other object throws InvalidCastException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool IsSubscriber(object databaseManager) => ((Act.Framework.ActDatabase.ActDatabaseManager)databaseManager).IsSubscriber;

        /// <summary>
        /// Returns the same StringBuilder, so calls can chain; a null line appends only the line
        /// terminator.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object AppendLine(object builder, object line) => ((StringBuilder)builder).AppendLine((string)line);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetRoles(object framework) => ((Act.Framework.ActFramework)framework).Roles;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetUserRole(object user) => ((Act.Framework.Users.User)user).Role;

        /// <summary>
        /// This getter and the other field-name and type-name getters cast to
        /// IxviVex.Properties.Settings, not to the Settings type that GetSecret and
        /// GetDefaultActivityTemplate take.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetOptOutContactFieldName(object settings) => ((IxviVex.Properties.Settings)settings).OptOutContactFieldName;

        /// <summary>
        /// Looks up a contact field descriptor by name through the Contacts helper. What an unknown
        /// name yields is up to that helper.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetContactFieldDescriptor(object contacts, object fieldName) => ((Contacts)contacts).GetContactFieldDescriptor((string)fieldName);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetLastSendContactFieldName(object settings) => ((IxviVex.Properties.Settings)settings).LastSendContactFieldName;

        /// <summary>
        /// Forwards the name, the FieldDataType and three bool flags to newContactField in the same
        /// order. Because all three flags are bool, the compiler cannot catch a call site that
        /// swaps them.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object NewContactField(object fields, object fieldName, Act.Framework.Database.FieldDataType ft, bool isPrimary, bool isTracked, bool isReadonly) => ((DBFields)fields).newContactField((string)fieldName, ft, isPrimary, isTracked, isReadonly);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetLastReceivedContactFieldName(object settings) => ((IxviVex.Properties.Settings)settings).LastReceivedContactFieldName;

        /// <summary>
        /// Any subclass of MutableEntity is accepted, because the cast is to that base type before
        /// Update is called.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void UpdateEntity(object entity) => ((Act.Framework.MutableEntities.MutableEntity)entity).Update();

        /// <summary>
        /// Hands both the MutableEntities helper and the entity to getField_Bool, which does the
        /// field read by name.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool GetFieldBool(object entities, object entity, object fieldName) => ((MutableEntities)entities).getField_Bool((Act.Framework.MutableEntities.MutableEntity)entity, (string)fieldName);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetActivityTypeName(object settings) => ((IxviVex.Properties.Settings)settings).ActivityTypeName;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetSentHistoryTypeName(object settings) => ((IxviVex.Properties.Settings)settings).SentHistoryTypeName;

        /// <summary>
        /// ReplyHistoryType, AlertHistoryType and ErrorHistoryType are read the same way as the
        /// type names above, and each is returned as object whatever type the property has.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetReplyHistoryType(object settings) => ((IxviVex.Properties.Settings)settings).ReplyHistoryType;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetAlertHistoryType(object settings) => ((IxviVex.Properties.Settings)settings).AlertHistoryType;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetErrorHistoryType(object settings) => ((IxviVex.Properties.Settings)settings).ErrorHistoryType;

        /// <summary>
        /// string.Concat over an array treats null elements as empty, e.g. {"a", null, "b"} gives
        /// "ab", but a null array throws ArgumentNullException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ConcatArray(object parts) => string.Concat((string[])parts);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetActivityType(object activities, object name) => ((Activities)activities).GetActivityType((string)name);

        /// <summary>
        /// Both operands are cast to HistoryType, so == binds to the operator HistoryType declares,
        /// or to reference equality if it declares none.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool HistoryTypesEqual(object left, object right) => (Act.Framework.Histories.HistoryType)left == (Act.Framework.Histories.HistoryType)right;

        /// <summary>
        /// Concat of three strings treats a null part as empty.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ConcatThree(object first, object second, object third) => string.Concat((string)first, (string)second, (string)third);

        /// <summary>
        /// Looks up a history type by name under a given activity type, unlike
        /// GetHistoryTypeByName, which takes only a name.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetHistoryTypeForActivity(object histories, object activityType, object name) => ((Histories)histories).GetHistoryType((Act.Framework.Activities.ActivityType)activityType, (string)name);

        /// <summary>
        /// Passes the name and the string array of history type names to newCustomActivityType
        /// unchanged.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object NewCustomActivityType(object activities, object name, object historyTypeNames) => ((Activities)activities).newCustomActivityType((string)name, (string[])historyTypeNames);

        /// <summary>
        /// Forwards the two bool flags unchanged and in order to HistoryManager.GetHistoryTypes.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetHistoryTypes(object historyManager, object activityType, bool first, bool second) => ((Act.Framework.Histories.HistoryManager)historyManager).GetHistoryTypes((Act.Framework.Activities.ActivityType)activityType, first, second);

        /// <summary>
        /// Returns ClearType as a HistoryClearType value rather than as object, so callers can
        /// compare it directly.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static Act.Framework.Histories.HistoryClearType GetClearType(object historyType) => ((Act.Framework.Histories.HistoryType)historyType).ClearType;

        /// <summary>
        /// The history types must be an actual BareCustomHistoryType array. An object array holding
        /// such items still fails the cast, because array casts check the runtime element type.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void UpdateCustomActivityType(object activityManager, object activityType, bool flag, object historyTypes) => ((Act.Framework.Activities.ActivityManager)activityManager).UpdateCustomActivityType((Act.Framework.Activities.ActivityType)activityType, flag, (Act.Framework.Activities.BareCustomHistoryType[])historyTypes);

        /// <summary>
        /// Works for both FileInfo and DirectoryInfo, since the cast is to their base
        /// FileSystemInfo. FullName is the absolute path, whereas GetFileName gives only the last
        /// segment.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetFileFullName(object info) => ((FileSystemInfo)info).FullName;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetTemplateFileName(object library, object name) => ((ActLibrary)library).getTemplateFileName((string)name);

        /// <summary>
        /// File.Copy without an overwrite flag throws IOException when the destination already
        /// exists, so an existing target has to be handled before calling this.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void CopyFile(object source, object destination) => File.Copy((string)source, (string)destination);

        /// <summary>
        /// For a file, Name keeps the extension: C:\Temp\a.txt gives "a.txt".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetFileName(object info) => ((FileSystemInfo)info).Name;

        /// <summary>
        /// The string != operator compares by value, ordinally and case-sensitively. Two nulls
        /// count as equal, and null differs from any non-null string.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool StringsDiffer(object left, object right) => (string)left != (string)right;

        /// <summary>
        /// File.WriteAllText creates the file or replaces its whole content, writing UTF-8 without
        /// a byte order mark; a missing parent folder throws DirectoryNotFoundException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void WriteAllText(object path, object contents) => File.WriteAllText((string)path, (string)contents);

        /// <summary>
        /// DisplayName is the country or region name as localized by the runtime, not by the
        /// RegionInfo's own culture.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetRegionDisplayName(object region) => ((System.Globalization.RegionInfo)region).DisplayName;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetActivityTypeNameOf(object activityType) => ((Act.Framework.Activities.ActivityType)activityType).Name;

        /// <summary>
        /// Reads DefaultActivityTemplate from the same Settings type that GetSecret uses, not from
        /// IxviVex.Properties.Settings.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetDefaultActivityTemplate(object settings) => ((Settings)settings).DefaultActivityTemplate;

        /// <summary>
        /// Four-part Concat in which a null part counts as empty.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ConcatFour(object first, object second, object third, object fourth) => string.Concat((string)first, (string)second, (string)third, (string)fourth);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int GetMajor(object assembly) => ((Assembly)assembly).Major;

        /// <summary>
        /// Returns Environment.NewLine, which is "\r\n" on Windows, typed as object.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetNewLine() => Environment.NewLine;

        /// <summary>
        /// Replace swaps every occurrence ordinally, e.g. "Hi {name}" with "{name}" and "Ann" gives
        /// "Hi Ann". A null newValue deletes the matches, and a null or empty oldValue throws.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ReplaceString(object text, object oldValue, object newValue) => ((string)text).Replace((string)oldValue, (string)newValue);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetHistories(object framework) => ((Act.Framework.ActFramework)framework).Histories;

        /// <summary>
        /// Wraps one contact in a ContactList through the ContactManager, which is the form
        /// CreateHistoryForList takes.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetContactAsContactList(object contactManager, object contact) => ((Act.Framework.Contacts.ContactManager)contactManager).GetContactAsContactList((Act.Framework.Contacts.Contact)contact);

        /// <summary>
        /// DateTime.Now is local time with Kind set to Local.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static DateTime GetNow() => DateTime.Now;

        /// <summary>
        /// Forwards all eleven arguments unchanged and in order. Casting the contacts argument to
        /// ContactList is what binds the list overload of CreateHistory.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object CreateHistoryForList(object historyManager, object contacts, Guid groupId, object historyType, bool isPrivate, DateTime startTime, DateTime endTime, object regarding, object details, object attachment, Guid firstId, Guid secondId) => ((Act.Framework.Histories.HistoryManager)historyManager).CreateHistory((Act.Framework.Contacts.ContactList)contacts, groupId, (Act.Framework.Histories.HistoryType)historyType, isPrivate, startTime, endTime, (string)regarding, (string)details, (Act.Framework.SupplementalFiles.Attachment)attachment, firstId, secondId);

        /// <summary>
        /// InnerException is null when the exception wraps nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetInnerException(object exception) => ((Exception)exception).InnerException;

        /// <summary>
        /// GetType returns the runtime type, so a derived exception reports its own type rather
        /// than Exception.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static Type GetExceptionType(object exception) => ((Exception)exception).GetType();

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetExceptionMessage(object exception) => ((Exception)exception).Message;

        /// <summary>
        /// Looks up a user by its Guid through Users.getUser.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetUser(object users, Guid userId) => ((Users)users).getUser(userId);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetDbUser(object metaData) => ((MetaData)metaData).dbUser;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetContactId(object metaData) => ((MetaData)metaData).contactId;

        /// <summary>
        /// Fetches a contact by Guid through the Contacts helper's GetContactBy_Id.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetContactById(object contacts, Guid contactId) => ((Contacts)contacts).GetContactBy_Id(contactId);

        /// <summary>
        /// Content and SourceNumber are read from a MessageMedia Reply model; any other object
        /// fails the cast.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetReplyContent(object reply) => ((MessageMedia.Messages.Models.Reply)reply).Content;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetReplySourceNumber(object reply) => ((MessageMedia.Messages.Models.Reply)reply).SourceNumber;

        /// <summary>
        /// Looks up a history type by name alone, unlike GetHistoryTypeForActivity.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetHistoryTypeByName(object histories, object name) => ((Histories)histories).GetHistoryType((string)name);

        /// <summary>
        /// Same argument order as CreateHistoryForList, but casting to a single Contact binds the
        /// single-contact CreateHistory overload.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object CreateHistoryForContact(object historyManager, object contact, Guid groupId, object historyType, bool isPrivate, DateTime startTime, DateTime endTime, object regarding, object details, object attachment, Guid firstId, Guid secondId) => ((Act.Framework.Histories.HistoryManager)historyManager).CreateHistory((Act.Framework.Contacts.Contact)contact, groupId, (Act.Framework.Histories.HistoryType)historyType, isPrivate, startTime, endTime, (string)regarding, (string)details, (Act.Framework.SupplementalFiles.Attachment)attachment, firstId, secondId);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetContactFullName(object contact) => ((Act.Framework.Contacts.Contact)contact).FullName;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetContactCompany(object contact) => ((Act.Framework.Contacts.Contact)contact).Company;

        /// <summary>
        /// Returns HistoryTypeId as an int, so two history types can be compared by number instead
        /// of with HistoryTypesEqual.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int GetHistoryTypeId(object historyType) => ((Act.Framework.Histories.HistoryType)historyType).HistoryTypeId;

        /// <summary>
        /// Both arguments must be arrays of exactly the sort-criteria and IFilterCriteria types;
        /// lists fail the cast.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetHistoryList(object historyManager, object sortCriteria, object filterCriteria) => ((Act.Framework.Histories.HistoryManager)historyManager).GetHistories((Act.Framework.Histories.HistorySortCriteria[])sortCriteria, (Act.Framework.IFilterCriteria[])filterCriteria);

        /// <summary>
        /// The object must be a DataList&lt;IData&gt; or derive from it. A DataList built over a
        /// narrower item type fails the cast, because generic classes are invariant.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int GetDataListCount(object list) => ((Act.Shared.Collections.DataList<Act.Shared.Collections.IData>)list).Count;

        /// <summary>
        /// Indexes a HistoryList, where valid indexes run from 0 to the count from GetDataListCount
        /// minus one.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetHistoryAt(object list, int index) => ((Act.Framework.Histories.HistoryList)list)[index];

        /// <summary>
        /// Same as GetStringLength: UTF-16 code units.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int GetTextLength(object text) => ((string)text).Length;

        /// <summary>
        /// IndexOf(char) is ordinal and returns -1 when the character is absent, e.g. ':' in "ab:c"
        /// gives 2.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int IndexOfChar(object text, char value) => ((string)text).IndexOf(value);

        /// <summary>
        /// Substring(start, length) throws ArgumentOutOfRangeException when start plus length
        /// passes the end; "ab:c" from 0 for 2 gives "ab".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object SubstringRange(object text, int start, int length) => ((string)text).Substring(start, length);

        /// <summary>
        /// Trim removes leading and trailing white space, including tabs and line breaks, and
        /// leaves inner spaces alone.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object TrimString(object text) => ((string)text).Trim();

        /// <summary>
        /// Encoding.ASCII writes '?' for any character above 127 and reads '?' for bytes above 127,
        /// so "café" through GetBytes and GetString comes back as "caf?".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetAsciiEncoding() => Encoding.ASCII;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetBytes(object encoding, object text) => ((Encoding)encoding).GetBytes((string)text);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetString(object encoding, object bytes) => ((Encoding)encoding).GetString((byte[])bytes);

        /// <summary>
        /// Math.Ceiling rounds toward positive infinity: 2.1 gives 3, 3.0 stays 3, and -2.1 gives
        /// -2.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static double Ceiling(double value) => Math.Ceiling(value);

        /// <summary>
        /// WPF MessageBox.Show blocks until the user closes the box and returns the button that was
        /// clicked.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static System.Windows.MessageBoxResult ShowMessageBox(object text, object caption, System.Windows.MessageBoxButton button, System.Windows.MessageBoxImage image) => System.Windows.MessageBox.Show((string)text, (string)caption, button, image);

        /// <summary>
        /// Marquee style animates without using Value, while Blocks and Continuous draw the bar
        /// from Value.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetProgressBarStyle(object progressBar, System.Windows.Forms.ProgressBarStyle style) => ((System.Windows.Forms.ProgressBar)progressBar).Style = style;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void ShowControl(object control) => ((System.Windows.Forms.Control)control).Show();

        /// <summary>
        /// Refresh invalidates the control and repaints it at once, whereas Show only makes it
        /// visible.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void RefreshControl(object control) => ((System.Windows.Forms.Control)control).Refresh();

        /// <summary>
        /// RunWorkerAsync raises DoWork on a thread-pool thread, with the argument available as
        /// DoWorkEventArgs.Argument; calling it while the worker is busy throws
        /// InvalidOperationException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void RunWorkerAsync(object worker, object argument) => ((System.ComponentModel.BackgroundWorker)worker).RunWorkerAsync(argument);

        /// <summary>
        /// Close on a form shown modelessly also disposes it.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void CloseForm(object form) => ((System.Windows.Forms.Form)form).Close();

        /// <summary>
        /// Reading Result throws TargetInvocationException wrapping the DoWork exception if the
        /// work failed, and InvalidOperationException if it was cancelled.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetWorkerResult(object args) => ((System.ComponentModel.RunWorkerCompletedEventArgs)args).Result;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetCurrentView(object application) => ((Act.UI.ActApplication)application).CurrentView;

        /// <summary>
        /// Control.Invoke runs the delegate on the thread that owns the control and returns its
        /// return value. The calling thread blocks until that run ends.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object InvokeOnControl(object control, object method) => ((System.Windows.Forms.Control)control).Invoke((Delegate)method);

        /// <summary>
        /// Needs exactly a List of Reply; other reply collections fail the cast.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int GetReplyCount(object replies) => ((System.Collections.Generic.List<MessageMedia.Messages.Models.Reply>)replies).Count;

        /// <summary>
        /// Fills placeholders {0} to {2}; a higher index throws FormatException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object FormatThree(object format, object first, object second, object third) => string.Format((string)format, first, second, third);

        /// <summary>
        /// Passes the Reply to SMSProvider.ConfirmReply.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void ConfirmReply(object provider, object reply) => ((SMSProvider)provider).ConfirmReply((MessageMedia.Messages.Models.Reply)reply);

        /// <summary>
        /// The Result set here is what BackgroundWorker passes to RunWorkerCompleted, where
        /// GetWorkerResult reads it back.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetWorkResult(object args, object result) => ((System.ComponentModel.DoWorkEventArgs)args).Result = result;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object AppendEmptyLine(object builder) => ((StringBuilder)builder).AppendLine();

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static DateTime GetHistoryStartTime(object history) => ((Act.Framework.Histories.History)history).StartTime;

        /// <summary>
        /// Append with a null string appends nothing and returns the same builder.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object Append(object builder, object text) => ((StringBuilder)builder).Append((string)text);

        /// <summary>
        /// The args must be an object array. A string array also passes, through array covariance,
        /// and its elements fill the placeholders in order.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object FormatArray(object format, object args) => string.Format((string)format, (object[])args);

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetHistoryDetails(object history) => ((Act.Framework.Histories.History)history).Details;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetCurrentDatabase(object framework) => ((Act.Framework.ActFramework)framework).CurrentDatabase;

        /// <summary>
        /// Writes AccountSettings.location directly. A null passes through the cast and is stored
        /// as null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetAccountLocation(object accountSettings, object location) => ((AccountSettings)accountSettings).location = (string)location;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetHistoryRecorded(object message, bool value) => ((EmailMessage)message).historyRecorded = value;

        /// <summary>
        /// These EmailMessage setters write public fields directly with no validation. Each value
        /// goes through a string cast, so a null stays null and a non-string throws
        /// InvalidCastException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetErrorMessage(object message, object errorMessage) => ((EmailMessage)message).errorMessage = (string)errorMessage;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static Guid GetHistoryId(object history) => ((Act.Framework.Histories.History)history).ID;

        /// <summary>
        /// Guid != compares all 128 bits, so Guid.Empty differs from every other id.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool GuidsDiffer(Guid left, Guid right) => left != right;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetOriginalDate(object message, object originalDate) => ((EmailMessage)message).originalDate = (string)originalDate;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetReplierName(object message, object replierName) => ((EmailMessage)message).replierName = (string)replierName;

        /// <summary>
        /// Reads the User's DisplayName as object.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetUserDisplayName(object user) => ((Act.Framework.Users.User)user).DisplayName;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetSenderName(object message, object senderName) => ((EmailMessage)message).senderName = (string)senderName;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetReplyMessage(object message, object replyMessage) => ((EmailMessage)message).replyMessage = (string)replyMessage;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetReplyDate(object message, object replyDate) => ((EmailMessage)message).replyDate = (string)replyDate;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetReplyPhoneNumber(object message, object replyPhoneNumber) => ((EmailMessage)message).replyPhoneNumber = (string)replyPhoneNumber;

        /// <summary>
        /// Reads replyEmail from MetaData as is.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetReplyEmail(object metaData) => ((MetaData)metaData).replyEmail;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetTo(object message, object to) => ((EmailMessage)message).to = (string)to;

        /// <summary>
        /// Task.Wait blocks the calling thread until the task ends; a faulted task rethrows as
        /// AggregateException, whose wrapped error GetInnerException can reach.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void WaitTask(object task) => ((System.Threading.Tasks.Task)task).Wait();
    }
}
#pragma warning restore CS8321 // The local function is declared but never used
#pragma warning restore CS0162 // Unreachable code detected
#pragma warning restore CA1416 // Validate platform compatibility
#pragma warning restore IDE1006 // Naming Styles
#pragma warning restore IDE0060 // Remove unused parameter
#pragma warning restore IDE0059 // Unnecessary assignment of a value
#pragma warning restore IDE0051 // Remove unused private members
#pragma warning restore IDE0044 // Add readonly modifier
#pragma warning restore IDE0018 // Inline variable declaration
#pragma warning restore IDE0007 // Use implicit type
#pragma warning restore IDE0003 // Name can be simplified
#pragma warning restore IDE1006 // Naming Styles
