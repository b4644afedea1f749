// Stand-in for the Act! SDK (phones, opportunities, products, lookups, notes, associations, pick lists, supplemental files), written from the plug-in's callers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Act.Framework.Companies;
using Act.Framework.Contacts;
using Act.Framework.CustomEntities;
using Act.Framework.Database;
using Act.Framework.Groups;
using Act.Framework.MutableEntities;
using Act.Framework.Opportunities;
using Act.Shared.Collections;

namespace Act.Framework
{
    /// <summary>
    /// Most managers work on records in the framework's shared Store, and the phone manager locks
    /// it while scanning field definitions for a phone field. A stored phone string starting with
    /// "+" gets its country code by trying its first three, two, then one digits against a fixed
    /// table of eight countries: "+44 7700 900001" fails on 447, matches 44, and keeps "7700
    /// 900001" as the local number; otherwise the code is 0. Lookups keep the records of a type
    /// that satisfy every criterion, comparing text without case and ignoring LogicalOperator, so
    /// no criteria keeps all records. Products, notes, associations and stages come back empty or
    /// null.
    /// </summary>
    public static class ActPaths
    {
        public static string User_Documents => Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
    }

    /// <summary>Connection facts (ActFramework.Connection / Connections).</summary>
    public class ConnectionInfo
    {
        readonly ActFramework fw;
        internal ConnectionInfo(ActFramework fw) { this.fw = fw; }
        public string DatabaseName => fw.S.Name;
        public ConnectionPreferences Preferences => new ConnectionPreferences(fw);
    }

    public class ConnectionPreferences
    {
        readonly ActFramework fw;
        internal ConnectionPreferences(ActFramework fw) { this.fw = fw; }
        public LoggedOnUserContactInfo LoggedOnUserContact => new LoggedOnUserContactInfo { Id = fw.CurrentUser?.Contact?.ID };
        /// <summary>Email addresses of the database's administrators, separated by ';'.</summary>
        public string Act2EmailAdminEmails
        {
            get
            {
                var email = fw.Contacts.GetContactFieldDescriptor("Email");
                return string.Join(";", fw.S.Users.Where(u => u.Active && u.Role == fw.Roles.Role_Administrator && u.Contact != null)
                    .Select(u => email?.GetValue(u.Contact) as string).Where(e => !string.IsNullOrEmpty(e)));
            }
        }
    }

    public class LoggedOnUserContactInfo { public Guid? Id { get; set; } }

    public partial class ActFramework
    {
        public ConnectionInfo Connection => new ConnectionInfo(this);
        public ConnectionInfo Connections => Connection;
    }
}

namespace Act.Framework.Phones
{
    public class Mask
    {
        public Mask(string format) { Format = format; }
        public string Format { get; }
    }

    public class PhoneNumber
    {
        public PhoneNumber(string localNumber, string rawNumber, Mask mask, int countryCode)
        {
            LocalNumber = localNumber; RawNumber = rawNumber; Mask = mask; CountryCode = countryCode;
        }

        public string LocalNumber { get; }
        public string RawNumber { get; }
        public Mask Mask { get; }
        public int CountryCode { get; }
        public string FormattedNumber => CountryCode == 0 ? LocalNumber : "+" + CountryCode + " " + LocalNumber;
        public override string ToString() => FormattedNumber;

        /// <summary>Reads a stored number: "+44 7700 900001" has country code 44 and local number "7700 900001".</summary>
        internal static PhoneNumber Parse(string stored)
        {
            if (string.IsNullOrWhiteSpace(stored)) return null;
            string s = stored.Trim();
            if (s.StartsWith("+"))
            {
                string digits = new string(s.Skip(1).TakeWhile(c => char.IsDigit(c) || c == ' ').Where(char.IsDigit).ToArray());
                foreach (int len in new[] { 3, 2, 1 })
                    if (digits.Length > len && PhoneManager.Countries.ContainsValue(int.Parse(digits.Substring(0, len))))
                    {
                        int code = int.Parse(digits.Substring(0, len));
                        string rest = s.Substring(1 + code.ToString().Length).TrimStart();
                        return new PhoneNumber(rest, s, null, code);
                    }
            }
            return new PhoneNumber(s, s, null, 0);
        }
    }

    /// <summary>The phone view of a phone field ("TABLE.COLUMN"): values are PhoneNumber objects.</summary>
    public class PhoneNumberFieldDescriptor : PropertyDescriptor
    {
        internal PhoneNumberFieldDescriptor(string name) : base(name, null) { }
        public override Type ComponentType => typeof(MutableEntity);
        public override Type PropertyType => typeof(PhoneNumber);
        public override bool IsReadOnly => false;
        public override bool CanResetValue(object component) => false;
        public override void ResetValue(object component) { }
        public override bool ShouldSerializeValue(object component) => false;
        public override object GetValue(object component) => PhoneNumber.Parse(((MutableEntity)component).Get(Name) as string);
        public override void SetValue(object component, object value) => ((MutableEntity)component).Set(Name, ActStore.Coerce(FieldDataType.Phone, value));
    }

    public class PhoneManager : FrameworkManager
    {
        internal PhoneManager(ActFramework fw) : base(fw) { }

        internal static readonly Dictionary<string, int> Countries = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase)
        {
            { "United States", 1 }, { "France", 33 }, { "United Kingdom", 44 }, { "Germany", 49 }, { "South Africa", 27 },
            { "Australia", 61 }, { "New Zealand", 64 }, { "Ireland", 353 },
        };

        /// <summary>The phone descriptor of a phone field named "TABLE.COLUMN", or null.</summary>
        public PhoneNumberFieldDescriptor GetPhoneNumberFieldDescriptor(string name)
        {
            lock (Store)
                return Store.Fields.Values.SelectMany(f => f).Any(f => f.Name == name && f.ACTFieldType == FieldDataType.Phone)
                    ? new PhoneNumberFieldDescriptor(name) : null;
        }

        public int GetCountryCodeFromCountry(string country) => country != null && Countries.TryGetValue(country, out var code) ? code : 0;
        public string GetCountryFromCountryCode(int code) => Countries.FirstOrDefault(c => c.Value == code).Key ?? "";
        public Mask GetDefaultMask(string country, bool withCountryCode) => new Mask("");
        public string CountryNameFromEntity(MutableEntity entity) => entity?.Get("TBL_ADDRESS.COUNTRYNAME") as string ?? "";
    }
}

namespace Act.Framework.CustomEntities
{
    public abstract class CustomEntity : MutableEntity { }

    public class CustomEntityFieldDescriptor : MutableEntityFieldDescriptor
    {
        internal CustomEntityFieldDescriptor(string table, string column, string displayName, FieldDataType type, bool readOnly, Attribute[] attributes)
            : base(table, column, displayName, type, readOnly, attributes) { }
    }

    public class CustomEntityList<T> : DataList<T> where T : CustomEntity
    {
        internal CustomEntityList(IEnumerable<T> items) : base(items) { }
    }
}

namespace Act.Framework.Opportunities
{
    public enum OpportunityStatus { Open, Won, Closed, Inactive }

    public class Stage { public string Name { get; set; } public int Number { get; set; } }
    public class Process { public string Name { get; set; } public Stage[] Stages { get; set; } = new Stage[0]; }
    public class StageManager { public Process[] ActiveProcesses => new Process[0]; }

    public class Opportunity : MutableEntity
    {
        public Stage Stage { get; set; }
        public OpportunityStatus Status { get; set; }
        public object User1 { get; set; }
        public object User2 { get; set; }
        public object User3 { get; set; }
        public object User4 { get; set; }
        public object User5 { get; set; }
        public object User6 { get; set; }
        public object User7 { get; set; }
        public object User8 { get; set; }
        public CustomEntityList<OpportunityProduct> GetProducts(SortCriteria[] sort) => new CustomEntityList<OpportunityProduct>(new OpportunityProduct[0]);
        public ContactList GetContacts(SortCriteria[] sort) => new ContactList(new MutableEntity[0]);
        public CompanyList GetCompanies(SortCriteria[] sort) => new CompanyList(new MutableEntity[0]);
        public GroupList GetGroups(SortCriteria[] sort) => new GroupList(new MutableEntity[0]);
    }

    public class OpportunityList : MutableEntityList
    {
        internal OpportunityList(IEnumerable<MutableEntity> items) : base(items) { }
        public new Opportunity this[int index] => (Opportunity)Items[index];
    }

    public class OpportunityFieldDescriptor : MutableEntityFieldDescriptor
    {
        internal OpportunityFieldDescriptor(string table, string column, string displayName, FieldDataType type, bool readOnly, Attribute[] attributes)
            : base(table, column, displayName, type, readOnly, attributes) { }
    }

    public class OpportunityProduct : CustomEntity
    {
        public string Name { get; set; }
        public string ItemNumber { get; set; }
        public decimal Cost { get; set; }
        public decimal Price { get; set; }
        public decimal DiscountPrice { get; set; }
        public decimal Quantity { get; set; }
        public decimal Discount { get; set; }
        public void SetOpportunities(OpportunityList list) { }
    }

    public class Product { public string Name { get; set; } public string ItemNumber { get; set; } public decimal Price { get; set; } }

    public class OpportunityProductManager : FrameworkManager
    {
        internal OpportunityProductManager(ActFramework fw) : base(fw) { }
        public CustomEntityFieldDescriptor[] GetCustomEntityFieldDescriptors() => MutableEntityFieldDescriptor.Of<CustomEntityFieldDescriptor>(Store, RecordType.OpportunityProduct);
        public CustomEntityFieldDescriptor[] GetCustomEntityFieldDescriptors(FieldDataType[] types) => MutableEntityFieldDescriptor.Of<CustomEntityFieldDescriptor>(Store, RecordType.OpportunityProduct, types);
        public ComponentModel.DBFieldDescriptor[] GetFieldDescriptors() => GetCustomEntityFieldDescriptors();
        public CustomEntityFieldDescriptor[] GetPrimaryFieldDescriptors() => GetCustomEntityFieldDescriptors();
        public OpportunityProduct CreateCustomEntity() => (OpportunityProduct)Store.Wrap(RecordType.OpportunityProduct, null);
    }

    public class ProductManager : FrameworkManager
    {
        internal ProductManager(ActFramework fw) : base(fw) { OpportunityProductManager = new OpportunityProductManager(fw); }
        public OpportunityProductManager OpportunityProductManager { get; }
        public Product GetProductByName(string name) => null;
        public Product GetProductByItemNumber(string itemNumber) => null;
    }

    public class OpportunityManager : MutableEntityManager
    {
        internal OpportunityManager(ActFramework fw) : base(fw) { }
        public OpportunityFieldDescriptor[] GetMutableEntityFieldDescriptors() => MutableEntityFieldDescriptor.Of<OpportunityFieldDescriptor>(Store, RecordType.Opportunity);
        public OpportunityFieldDescriptor[] GetOpportunityFieldDescriptors(FieldDataType[] types) => MutableEntityFieldDescriptor.Of<OpportunityFieldDescriptor>(Store, RecordType.Opportunity, types);
        public OpportunityFieldDescriptor[] GetPrimaryFieldDescriptors() => GetMutableEntityFieldDescriptors();
        public OpportunityList GetOpportunitiesByID(SortCriteria[] sort, Guid[] ids) =>
            new OpportunityList(ActStore.Sort((ids ?? new Guid[0]).Select(id => Store.Find(RecordType.Opportunity, id)).Where(o => o != null), sort));
        public OpportunityList GetOpportunityAsOpportunityList(Opportunity opportunity) => new OpportunityList(new MutableEntity[] { opportunity });
    }
}

namespace Act.Framework.Lookups
{
    public enum LogicalOperator { End, And, Or, Nop, None }
    public enum OperatorEnum { Equal, PartialMatch, GreaterThan, GreaterThanEquals, LessThanEquals, GreaterThanOrEqual, LessThanOrEqual, IsExactly, IsGreaterThanOrEqual, IsLessThanOrEqual, BeginsWith, NotBlank }
    public enum ValueEnum { IsNotNull }

    public class CriteriaColumn
    {
        internal CriteriaColumn(MutableEntityFieldDescriptor field) { Field = field; }
        internal readonly MutableEntityFieldDescriptor Field;
    }

    public class Criteria
    {
        public Criteria(LogicalOperator logicalOperator, int openParens, int closeParens, CriteriaColumn column, OperatorEnum op, object value)
        {
            LogicalOperator = logicalOperator; Column = column; Operator = op; Value = value;
        }
        public LogicalOperator LogicalOperator { get; set; }
        internal readonly CriteriaColumn Column;
        internal readonly OperatorEnum Operator;
        internal readonly object Value;
    }

    /// <summary>A lookup's result: the records of one type.</summary>
    public class Lookup
    {
        readonly List<MutableEntity> items;
        internal Lookup(IEnumerable<MutableEntity> items) { this.items = items.ToList(); }
        public ContactList GetContacts(SortCriteria[] sort) => new ContactList(ActStore.Sort(items.OfType<Contact>(), sort));
        public CompanyList GetCompanies(SortCriteria[] sort) => new CompanyList(ActStore.Sort(items.OfType<Company>(), sort));
        public GroupList GetGroups(SortCriteria[] sort) => new GroupList(ActStore.Sort(items.OfType<Group>(), sort));
        public OpportunityList GetOpportunities(SortCriteria[] sort) => new OpportunityList(ActStore.Sort(items.OfType<Opportunity>(), sort));
    }

    /// <summary>Lookups by field value (Equal / PartialMatch / BeginsWith; other operators match everything).</summary>
    public class LookupManager : FrameworkManager
    {
        internal LookupManager(ActFramework fw) : base(fw) { }
        public CriteriaColumn GetCriteriaColumn(MutableEntityFieldDescriptor field) => new CriteriaColumn(field);

        Lookup Find(RecordType rt, Criteria[] criteria) =>
            new Lookup(Store.All(rt).Where(e => (criteria ?? new Criteria[0]).All(c => Matches(c.Column?.Field?.GetValue(e), c.Operator, c.Value))));

        static bool Matches(object value, OperatorEnum op, object wanted)
        {
            string v = Convert.ToString(value) ?? "", w = Convert.ToString(wanted) ?? "";
            switch (op)
            {
                case OperatorEnum.Equal: case OperatorEnum.IsExactly: return string.Equals(v, w, StringComparison.OrdinalIgnoreCase);
                case OperatorEnum.PartialMatch: return v.IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0;
                case OperatorEnum.BeginsWith: return v.StartsWith(w, StringComparison.OrdinalIgnoreCase);
                case OperatorEnum.NotBlank: return v.Length > 0;
                default: return true;
            }
        }

        public Lookup LookupContactsReplace(Criteria[] criteria, bool flag, bool includeUsers) => Find(RecordType.Contact, criteria);
        public Lookup LookupCompaniesReplace(object value, OperatorEnum op, CompanyFieldDescriptor field) => Find(RecordType.Company, new[] { new Criteria(LogicalOperator.End, 0, 0, GetCriteriaColumn(field), op, value) });
        public Lookup LookupCompaniesReplace(Criteria[] criteria) => Find(RecordType.Company, criteria);
        public Lookup LookupGroupsReplace(object value, OperatorEnum op, GroupFieldDescriptor field) => Find(RecordType.Group, new[] { new Criteria(LogicalOperator.End, 0, 0, GetCriteriaColumn(field), op, value) });
        public Lookup LookupGroupsReplace(Criteria[] criteria) => Find(RecordType.Group, criteria);
        public Lookup LookupOpportunitiesReplace(Criteria[] criteria) => Find(RecordType.Opportunity, criteria);
    }
}

namespace Act.Framework.Notes
{
    public enum NoteField { DatePerformed }
    public enum SystemNoteType { Memo }
    public class NoteType { public NoteType(SystemNoteType type) { } }
    public class NoteFieldDescriptor { public NoteFieldDescriptor(NoteField field) { } }
    public class NoteSortCriteria { public NoteSortCriteria(NoteFieldDescriptor field, ListSortDirection direction) { } }
    public class Note { public string NoteText { get; set; } public void Update() { } }

    public class NoteList : IEnumerable
    {
        public int Count => 0;
        public Note this[int index] => throw new ArgumentOutOfRangeException(nameof(index));
        public IEnumerator GetEnumerator() => new Note[0].GetEnumerator();
    }

    public class NoteManager : FrameworkManager
    {
        internal NoteManager(ActFramework fw) : base(fw) { }
        public NoteList GetNotes(NoteSortCriteria[] sort, Opportunity opportunity, object filter, bool flag) => new NoteList();
        public Note CreateNote(NoteType type, string text, DateTime date, bool isPrivate, ContactList contacts, CompanyList companies, GroupList groups,
            OpportunityList opportunities, SupplementalFiles.Attachment attachment, Guid createUserId, Guid manageUserId) => new Note { NoteText = text };
    }
}

namespace Act.Framework.Associations
{
    public enum StandardField { Role }

    public class Association
    {
        public Dictionary<StandardField, object> Fields { get; } = new Dictionary<StandardField, object>();
        public MutableEntity EntityTwo { get; set; }
    }

    public class AssociationManager { public Association[] GetAssociations(MutableEntity entity) => new Association[0]; }

    public class AssociationsManager
    {
        public AssociationManager GetAssociationManager(MutableEntity one, MutableEntity two) => new AssociationManager();
    }
}

namespace Act.Framework.PickLists
{
    public enum PickListType { String }
    public class PickListItem { public string Description { get; set; } public string Value { get; set; } }

    public class PickListItemCollection : IEnumerable
    {
        internal readonly List<PickListItem> Items = new List<PickListItem>();
        public PickListItem FindByStringValue(string value, bool ignoreCase) =>
            Items.FirstOrDefault(i => string.Equals(i.Value, value, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal));
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public class PickList { public string Name { get; set; } public PickListItemCollection Items { get; } = new PickListItemCollection(); }
    public class PickListFieldBindingInfo { public bool IsLimitToList { get; set; } }
    public interface IPickListControlSupport { PickListFieldBindingInfo GetPickListBindingInfo(ComponentModel.DBFieldDescriptor field); }

    public class PickListManager : FrameworkManager, IPickListControlSupport
    {
        internal PickListManager(ActFramework fw) : base(fw) { }
        readonly Dictionary<string, PickList> lists = new Dictionary<string, PickList>(StringComparer.OrdinalIgnoreCase);
        public PickList GetPickList(ComponentModel.DBFieldDescriptor field) => null;
        public PickList GetPickList(string name) => lists.TryGetValue(name, out var list) ? list : null;
        public PickList CreatePickList(string name, string description, PickListType type, PickListItem[] items)
        {
            var list = new PickList { Name = name };
            list.Items.Items.AddRange(items);
            return lists[name] = list;
        }
        public PickListFieldBindingInfo GetPickListBindingInfo(ComponentModel.DBFieldDescriptor field) => new PickListFieldBindingInfo();
    }
}

namespace Act.Framework.SupplementalFiles
{
    public class SupplementalFiles
    {
        public enum AttachmentMate { History, Note }
    }

    public class Attachment
    {
        public string FileName { get; internal set; }
        public string DisplayName { get; internal set; }
    }

    public class Workgroup { public string Path { get; internal set; } }

    /// <summary>Files kept with the database (type of ActFramework.SupplementalFileManager).</summary>
    public class SupplementalFileManager : FrameworkManager
    {
        internal SupplementalFileManager(ActFramework fw) : base(fw) { }
        public Workgroup Workgroup => new Workgroup { Path = Store.WorkgroupPath };
        public Attachment CreateAttachment(SupplementalFiles.AttachmentMate mate, string file, string displayName) => new Attachment { FileName = file, DisplayName = displayName };
        public Attachment CreateShortcutAttachment(SupplementalFiles.AttachmentMate mate, string file, string displayName) => CreateAttachment(mate, file, displayName);
    }
}
