// Stand-in for the Act! SDK (Act.Framework.ActFramework and its data store), written from the plug-in's callers.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Act.Framework.Activities;
using Act.Framework.Contacts;
using Act.Framework.Database;
using Act.Framework.Histories;
using Act.Framework.MutableEntities;
using Act.Framework.Roles;
using Act.Framework.Users;
using Act.Shared.Licensing;

namespace Act.Framework
{
    /// <summary>
    /// The session object. Stand-in use: <c>var fw = new ActFramework(); fw.LogOn("Chris", "", "localhost", "ActDemo");</c>
    /// logs on to <see cref="DataFile"/> (default: ActData.xml next to Act.dll, where the build copies it); <c>LogOn(padFile, user, password)</c> and
    /// <c>ActFramework.Open(dataFile, user)</c> take the data file path instead. Sessions on the same file share one in-memory
    /// database (loaded once per process and path; nothing is written back to the file), so a copy of the file under
    /// another path gives a fresh database.
    /// </summary>
    public partial class ActFramework
    {
        public static string DataFile = Path.Combine(Path.GetDirectoryName(new Uri(typeof(ActFramework).Assembly.CodeBase).LocalPath), "ActData.xml");

        internal ActStore Store;

        public static ActFramework Open(string dataFile, string userLogOn)
        {
            var fw = new ActFramework();
            fw.LogOn(dataFile, userLogOn, "");
            return fw;
        }

        public bool IsLoggedOn => Store != null;

        /// <summary>
        /// This stub ignores the host argument and compares the database name only with the name
        /// stored in DataFile, ignoring case, whereas the SDK connects to the database on the named
        /// server.
        /// </summary>
        public void LogOn(string userName, string password, string host, string databaseName) => LogOnTo(DataFile, userName, password, databaseName);

        public void LogOn(string padFile, string userName, string password) => LogOnTo(padFile, userName, password, null);

        public void LogOn(string userName, string password, string role, string host, string databaseName, bool a, bool b, bool c, bool d, bool e, LogonTrack track)
            => LogOn(userName, password, host, databaseName);

        void LogOnTo(string file, string userName, string password, string databaseName)
        {
            if (Store != null) throw new InvalidOperationException("Already logged on.");
            var store = ActStore.Open(file);
            if (!string.IsNullOrEmpty(databaseName) && !string.Equals(databaseName, store.Name, StringComparison.OrdinalIgnoreCase))
                throw new NotLoggedOnException("Database not found: " + databaseName);
            var user = store.Users.FirstOrDefault(u => u.Active && string.Equals(u.UserLogOn, userName, StringComparison.OrdinalIgnoreCase));
            if (user == null || user.Password != (password ?? ""))
                throw new NotLoggedOnException("Invalid user name or password.");
            Store = store;
            CurrentUser = user;
            lock (store) store.Sessions.Add(this);
            LicenseManager = new LicenseManager(store.Tier);
            Users = new UserManager(this);
            Roles = new RoleManager(this);
            Teams = new Teams.TeamManager(this);
            Contacts = new ContactManager(this);
            Companies = new Companies.CompanyManager(this);
            Groups = new Groups.GroupManager(this);
            Opportunities = new Opportunities.OpportunityManager(this);
            Products = new Opportunities.ProductManager(this);
            Histories = new HistoryManager(this);
            Activities = new ActivityManager(this);
            ActivitySeries = new ActivitySeries.ActivitySeriesManager(this);
            CalendarDelegates = new CalendarDelegates.CalendarDelegateManager(this);
            Database = new DatabaseManager(this);
            Fields = new FieldDescriptorManager(this);
            ActDatabase = new ActDatabase.ActDatabaseManager(this);
            SupplementalFileManager = new SupplementalFiles.SupplementalFileManager(this);
            PhoneManager = new Phones.PhoneManager(this);
            PickLists = new PickLists.PickListManager(this);
            Lookups = new Lookups.LookupManager(this);
            Notes = new Notes.NoteManager(this);
        }

        public void LogOff()
        {
            if (Store == null) return;
            lock (Store)
            {
                Store.Sessions.Remove(this);
                if (Store.LockOwner == this) Store.LockOwner = null;
            }
            Store = null;
            CurrentUser = null;
        }

        internal ActStore S => Store ?? throw new NotLoggedOnException();

        public User CurrentUser { get; private set; }
        public string CurrentDatabase => S.Name;
        public string User => CurrentUser?.Name;
        public string GetAMASerialNumber() => S.Serial;
        public override string ToString() => Store?.Name ?? base.ToString();

        public LicenseManager LicenseManager { get; private set; }
        public UserManager Users { get; private set; }
        public RoleManager Roles { get; private set; }
        public RoleManager RoleManager => Roles;
        public Teams.TeamManager Teams { get; private set; }
        public ContactManager Contacts { get; private set; }
        public Companies.CompanyManager Companies { get; private set; }
        public Groups.GroupManager Groups { get; private set; }
        public Opportunities.OpportunityManager Opportunities { get; private set; }
        public Opportunities.ProductManager Products { get; private set; }
        public Opportunities.StageManager StageManager { get; } = new Opportunities.StageManager();
        public HistoryManager Histories { get; private set; }
        public ActivityManager Activities { get; private set; }
        public ActivitySeries.ActivitySeriesManager ActivitySeries { get; private set; }
        public CalendarDelegates.CalendarDelegateManager CalendarDelegates { get; private set; }
        public DatabaseManager Database { get; private set; }
        public FieldDescriptorManager Fields { get; private set; }
        public ActDatabase.ActDatabaseManager ActDatabase { get; private set; }
        public SupplementalFiles.SupplementalFileManager SupplementalFileManager { get; private set; }
        public Phones.PhoneManager PhoneManager { get; private set; }
        public PickLists.PickListManager PickLists { get; private set; }
        public Lookups.LookupManager Lookups { get; private set; }
        public Notes.NoteManager Notes { get; private set; }
        public Associations.AssociationsManager Associations { get; } = new Associations.AssociationsManager();
    }

    /// <summary>Base of the managers a logged-on framework hands out.</summary>
    public abstract class FrameworkManager
    {
        internal readonly ActFramework Fw;
        internal FrameworkManager(ActFramework fw) { Fw = fw; }
        internal ActStore Store => Fw.S;
    }

    public class LicenseManager
    {
        internal LicenseManager(ProductTier tier) { ProductTier = tier; }
        public ProductTier ProductTier { get; }
    }

    public enum RecordType { Contact, Company, Group, Opportunity, OpportunityProduct, ProductService }
    public enum DatabaseLockType { Locked, Unlocked, LockPending }
    public enum LogonTrack { Track_None }

    public class NotLoggedOnException : Exception
    {
        public NotLoggedOnException() : base("Not logged on.") { }
        public NotLoggedOnException(string message) : base(message) { }
    }

    /// <summary>The in-memory database loaded from a data file (see ActData.xml).</summary>
    internal sealed class ActStore
    {
        static readonly Dictionary<string, ActStore> open = new Dictionary<string, ActStore>();

        internal string Name, Schema, Serial, WorkgroupPath;
        internal ProductTier Tier;
        internal readonly Dictionary<RecordType, List<MutableEntityFieldDescriptor>> Fields = new Dictionary<RecordType, List<MutableEntityFieldDescriptor>>();
        internal readonly Dictionary<RecordType, List<Dictionary<string, object>>> Rows = new Dictionary<RecordType, List<Dictionary<string, object>>>();
        internal readonly List<User> Users = new List<User>();
        internal readonly Dictionary<string, Role> Roles = new Dictionary<string, Role>(StringComparer.OrdinalIgnoreCase);
        internal readonly List<ActivityType> ActivityTypes = new List<ActivityType>();
        internal readonly List<HistoryType> HistoryTypes = new List<HistoryType>();
        internal readonly List<History> Histories = new List<History>();
        internal readonly List<ActFramework> Sessions = new List<ActFramework>();
        internal ActFramework LockOwner;
        internal string LockReason;

        internal static ActStore Open(string file)
        {
            string full = Path.GetFullPath(file);
            lock (open)
            {
                if (!open.TryGetValue(full, out var store))
                    open[full] = store = Load(full);
                return store;
            }
        }

        internal static readonly Dictionary<RecordType, string> MainTable = new Dictionary<RecordType, string>
        {
            { RecordType.Contact, "TBL_CONTACT" }, { RecordType.Company, "TBL_COMPANY" }, { RecordType.Group, "TBL_GROUP" },
            { RecordType.Opportunity, "TBL_OPPORTUNITY" }, { RecordType.OpportunityProduct, "TBL_OPPORTUNITYPRODUCT" }, { RecordType.ProductService, "TBL_PRODUCT" },
        };

        static ActStore Load(string file)
        {
            var root = XDocument.Load(file).Root;
            string A(XElement e, string n, string d = null) => (string)e.Attribute(n) ?? d;
            var s = new ActStore
            {
                Name = A(root, "name"),
                Schema = A(root, "schema", "0.0.0.0"),
                Serial = A(root, "serial", ""),
                Tier = (ProductTier)Enum.Parse(typeof(ProductTier), A(root, "tier", "Standard")),
            };
            s.WorkgroupPath = Path.Combine(Path.GetDirectoryName(file), A(root, "workgroup", s.Name + "-database files")) + Path.DirectorySeparatorChar;
            System.IO.Directory.CreateDirectory(s.WorkgroupPath);
            System.IO.Directory.CreateDirectory(Path.Combine(s.WorkgroupPath, "Templates")); // the workgroup's template folder
            foreach (RecordType rt in Enum.GetValues(typeof(RecordType)))
            {
                s.Fields[rt] = new List<MutableEntityFieldDescriptor>();
                s.Rows[rt] = new List<Dictionary<string, object>>();
            }
            foreach (var fs in root.Elements("fields"))
            {
                var rt = (RecordType)Enum.Parse(typeof(RecordType), A(fs, "record"));
                foreach (var f in fs.Elements("field"))
                {
                    var type = (FieldDataType)Enum.Parse(typeof(FieldDataType), A(f, "type"));
                    object def = A(f, "default") == null ? null : Coerce(type, A(f, "default"));
                    s.Fields[rt].Add(MutableEntityFieldDescriptor.Create(rt, A(f, "table"), A(f, "column"), A(f, "name"), type,
                        A(f, "readonly") == "true", int.Parse(A(f, "size", "255")), true, def));
                }
            }
            foreach (var role in new[] { "Administrator", "Manager", "Standard", "Restricted", "Browse" })
                s.Roles[role] = new Role(role);
            foreach (var u in root.Element("users").Elements("user"))
                s.Users.Add(new User(s, new Guid(A(u, "id")), A(u, "logon"), A(u, "name"), s.Roles[A(u, "role", "Standard")],
                    A(u, "contact") == null ? Guid.Empty : new Guid(A(u, "contact")), A(u, "active") != "false", A(u, "password", "")));
            void LoadRows(string list, string item, RecordType rt)
            {
                foreach (var r in root.Element(list)?.Elements(item) ?? Enumerable.Empty<XElement>())
                {
                    var row = new Dictionary<string, object> { ["ID"] = new Guid(A(r, "id")) };
                    foreach (var v in r.Elements("f"))
                    {
                        var fd = s.Fields[rt].First(d => d.DisplayName == A(v, "n"));
                        row[fd.Name] = Coerce(fd.ACTFieldType, v.Value);
                    }
                    if (A(r, "manager") != null) row["RECORDMANAGERID"] = new Guid(A(r, "manager"));
                    if (A(r, "contacts") != null)
                        row["@contacts"] = A(r, "contacts").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(x => new Guid(x)).ToList();
                    s.Rows[rt].Add(row);
                }
            }
            LoadRows("contacts", "contact", RecordType.Contact);
            LoadRows("companies", "company", RecordType.Company);
            LoadRows("groups", "group", RecordType.Group);
            LoadRows("opportunities", "opportunity", RecordType.Opportunity);
            foreach (var at in root.Element("activitytypes")?.Elements("activitytype") ?? Enumerable.Empty<XElement>())
            {
                var type = new ActivityType(int.Parse(A(at, "id")), A(at, "name"), A(at, "description", ""));
                s.ActivityTypes.Add(type);
                foreach (var ht in at.Elements("historytype")) s.HistoryTypes.Add(ReadHistoryType(ht, type));
            }
            foreach (var ht in root.Element("historytypes")?.Elements("historytype") ?? Enumerable.Empty<XElement>())
                s.HistoryTypes.Add(ReadHistoryType(ht, null));
            return s;
        }

        static HistoryType ReadHistoryType(XElement e, ActivityType at) =>
            new HistoryType(int.Parse((string)e.Attribute("id")), (string)e.Attribute("name"), (string)e.Attribute("description") ?? "",
                (HistoryClearType)Enum.Parse(typeof(HistoryClearType), (string)e.Attribute("clear") ?? "None"), (string)e.Attribute("default") == "true", at);

        /// <summary>Converts a value to the storage form of a field type; null or "" clears.</summary>
        internal static object Coerce(FieldDataType type, object v)
        {
            if (v == null || (v is string t && t.Length == 0)) return null;
            var inv = CultureInfo.InvariantCulture;
            switch (type)
            {
                case FieldDataType.Date:
                case FieldDataType.DateTime:
                case FieldDataType.AnnualEvent:
                case FieldDataType.Time:
                    return v is DateTime ? v : DateTime.Parse(v.ToString(), inv);
                case FieldDataType.YesNo:
                    if (v is bool) return v;
                    var b = v.ToString().Trim().ToLowerInvariant();
                    return b == "true" || b == "yes" || b == "y" || b == "1";
                case FieldDataType.Number:
                case FieldDataType.Integer:
                    return Convert.ToInt32(v, inv);
                case FieldDataType.Currency:
                case FieldDataType.Decimal:
                    return Convert.ToDecimal(v, inv);
                case FieldDataType.Phone:
                    return v is Phones.PhoneNumber p ? p.FormattedNumber : v.ToString();
                default:
                    return v.ToString();
            }
        }

        internal int NextTypeId() => Math.Max(ActivityTypes.Select(a => a.ActivityTypeId).DefaultIfEmpty(0).Max(), HistoryTypes.Select(h => h.ID).DefaultIfEmpty(0).Max()) + 1;

        internal MutableEntity Wrap(RecordType rt, Dictionary<string, object> row)
        {
            MutableEntity e;
            switch (rt)
            {
                case RecordType.Contact: e = new Contact(); break;
                case RecordType.Company: e = new Companies.Company(); break;
                case RecordType.Group: e = new Groups.Group(); break;
                case RecordType.Opportunity: e = new Opportunities.Opportunity(); break;
                default: e = new Opportunities.OpportunityProduct(); break;
            }
            e.Attach(this, rt, row);
            return e;
        }

        internal IEnumerable<MutableEntity> All(RecordType rt) => Rows[rt].Select(r => Wrap(rt, r));

        internal MutableEntity Find(RecordType rt, Guid id)
        {
            var row = Rows[rt].FirstOrDefault(r => (Guid)r["ID"] == id);
            return row == null ? null : Wrap(rt, row);
        }

        /// <summary>Orders entities by each sort criterion's field in turn.</summary>
        internal static IEnumerable<T> Sort<T>(IEnumerable<T> items, Shared.Collections.SortCriteria[] criteria)
        {
            if (criteria == null || criteria.Length == 0) return items;
            IOrderedEnumerable<T> o = null;
            foreach (var c in criteria)
            {
                Func<T, object> key = x => c.Descriptor?.GetValue(x);
                bool desc = c.Direction == System.ComponentModel.ListSortDirection.Descending;
                o = o == null ? (desc ? items.OrderByDescending(key, Comparer) : items.OrderBy(key, Comparer))
                              : (desc ? o.ThenByDescending(key, Comparer) : o.ThenBy(key, Comparer));
            }
            return o;
        }

        static readonly IComparer<object> Comparer = Comparer<object>.Create((a, b) =>
            a == null ? (b == null ? 0 : -1) : b == null ? 1 :
            a is string x && b is string y ? string.Compare(x, y, StringComparison.OrdinalIgnoreCase) :
            a.GetType() == b.GetType() && a is IComparable ca ? ca.CompareTo(b) : string.Compare(a.ToString(), b.ToString(), StringComparison.OrdinalIgnoreCase));
    }
}
