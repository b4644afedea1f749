// Stand-in for the Act! SDK (entities, field descriptors, contacts, companies, groups), written from the plug-in's callers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Act.Framework.Database;
using Act.Framework.MutableEntities;
using Act.Shared.Collections;

namespace Act.Framework.Entities
{
    public abstract class Entity
    {
        public Guid ID { get; internal set; }
    }
}

namespace Act.Framework.ComponentModel
{
    /// <summary>A database field; its Name is "TABLE.COLUMN", the key of its value in a record.</summary>
    public class DBFieldDescriptor : PropertyDescriptor
    {
        readonly string displayName;
        readonly bool readOnly;

        internal DBFieldDescriptor(string table, string column, string displayName, FieldDataType type, bool readOnly, Attribute[] attributes)
            : base(table + "." + column, attributes)
        {
            TableName = table; ColumnName = column; this.displayName = displayName; ACTFieldType = type; this.readOnly = readOnly;
        }

        public string TableName { get; }
        public string ColumnName { get; }
        public FieldDataType ACTFieldType { get; }
        public override string DisplayName => displayName;
        public override bool IsReadOnly => readOnly;
        public override Type ComponentType => typeof(MutableEntity);
        public override Type PropertyType => typeof(object);
        public override bool CanResetValue(object component) => false;
        public override void ResetValue(object component) { }
        public override bool ShouldSerializeValue(object component) => false;
        public override object GetValue(object component) => ((MutableEntity)component).Get(Name);
        public override void SetValue(object component, object value) => ((MutableEntity)component).Set(Name, ActStore.Coerce(ACTFieldType, value));
    }

    public enum AggregationType { Top_Level }
}

namespace Act.Framework.MutableEntities
{
    /// <summary>A record: reads see its unsaved changes, Update/Save writes them to the database.</summary>
    public abstract class MutableEntity : Entities.Entity
    {
        internal ActStore Store;
        internal RecordType Type;
        Dictionary<string, object> row;
        bool isNew;
        readonly Dictionary<string, object> pending = new Dictionary<string, object>();

        internal void Attach(ActStore store, RecordType type, Dictionary<string, object> stored)
        {
            Store = store; Type = type; isNew = stored == null;
            row = stored ?? new Dictionary<string, object> { ["ID"] = Guid.NewGuid() };
            ID = (Guid)row["ID"];
        }

        internal Dictionary<string, object> Row => row;

        internal object Get(string key)
        {
            lock (Store) return pending.TryGetValue(key, out var v) || row.TryGetValue(key, out v) ? v : null;
        }

        internal void Set(string key, object value) => pending[key] = value;

        string Table => ActStore.MainTable[Type];

        public Guid RecordManagerID => Get("RECORDMANAGERID") as Guid? ?? Guid.Empty;
        public void SetRecordManager(Users.User user) => Set("RECORDMANAGERID", user.ID);
        public AccessType AccessType { get; set; }
        /// <summary>
        /// IsLimitedAccess is fixed to false in this stub whatever AccessType holds, while the SDK
        /// reports whether the record's access is limited.
        /// </summary>
        public bool IsLimitedAccess() => false;

        public virtual void Update()
        {
            lock (Store)
            {
                foreach (var kv in pending) row[kv.Key] = kv.Value;
                pending.Clear();
                row[Table + ".EDITDATE"] = DateTime.Now;
                if (isNew)
                {
                    row[Table + ".CREATEDATE"] = DateTime.Now;
                    Store.Rows[Type].Add(row);
                    isNew = false;
                }
            }
        }

        public void Save() => Update();
    }

    public class MutableEntityFieldDescriptor : ComponentModel.DBFieldDescriptor
    {
        internal MutableEntityFieldDescriptor(string table, string column, string displayName, FieldDataType type, bool readOnly, Attribute[] attributes)
            : base(table, column, displayName, type, readOnly, attributes) { }

        internal static MutableEntityFieldDescriptor Create(RecordType rt, string table, string column, string displayName, FieldDataType type,
            bool readOnly, int size, bool allowEmpty, object defaultValue)
        {
            var a = new List<Attribute> { new StringSizeAttribute((ushort)size), new AllowEmptyFieldAttribute(allowEmpty) };
            if (defaultValue != null) a.Add(new DefaultFieldValueAttribute(defaultValue));
            switch (rt)
            {
                case RecordType.Contact: return new Contacts.ContactFieldDescriptor(table, column, displayName, type, readOnly, a.ToArray());
                case RecordType.Company: return new Companies.CompanyFieldDescriptor(table, column, displayName, type, readOnly, a.ToArray());
                case RecordType.Group: return new Groups.GroupFieldDescriptor(table, column, displayName, type, readOnly, a.ToArray());
                case RecordType.Opportunity: return new Opportunities.OpportunityFieldDescriptor(table, column, displayName, type, readOnly, a.ToArray());
                default: return new CustomEntities.CustomEntityFieldDescriptor(table, column, displayName, type, readOnly, a.ToArray());
            }
        }

        internal static T[] Of<T>(ActStore store, RecordType rt, FieldDataType[] types = null) where T : MutableEntityFieldDescriptor
        {
            lock (store) return store.Fields[rt].Where(f => types == null || types.Contains(f.ACTFieldType)).Cast<T>().ToArray();
        }

        internal static T Find<T>(ActStore store, RecordType rt, string name) where T : MutableEntityFieldDescriptor
        {
            var all = Of<T>(store, rt);
            return all.FirstOrDefault(f => f.Name == name)
                ?? all.FirstOrDefault(f => string.Equals(f.DisplayName, name, StringComparison.OrdinalIgnoreCase))
                ?? all.FirstOrDefault(f => string.Equals(f.ColumnName, name, StringComparison.OrdinalIgnoreCase));
        }
    }

    public class MutableEntityList : DataList<MutableEntity>
    {
        internal MutableEntityList(IEnumerable<MutableEntity> items) : base(items) { }
        public bool Contains(MutableEntity entity) => entity != null && Items.Any(e => e.ID == entity.ID);
    }

    public class MutableEntityManager : FrameworkManager
    {
        internal MutableEntityManager(ActFramework fw) : base(fw) { }
        public Accessor[] GetAccessors() => Store.Users.Select(u => new Accessor(u.Name, AccessorType.User)).ToArray();
        /// <summary>
        /// This overload ignores ids and returns every user, as the parameterless overload does,
        /// unlike the SDK, which returns the accessors of the records whose IDs are given.
        /// </summary>
        public Accessor[] GetAccessors(Guid[] ids) => GetAccessors();
        /// <summary>
        /// Empty body: the accessors are dropped in this stub, while the SDK sets who may access
        /// the record.
        /// </summary>
        public void SetAccessors(MutableEntity entity, Accessor[] accessors) { }
    }

    public class Accessor
    {
        public Accessor(string name, AccessorType type) { Name = name; AccessorType = type; }
        public static readonly Accessor Empty = new Accessor("", AccessorType.User);
        public string Name { get; }
        public AccessorType AccessorType { get; }
    }

    public enum AccessorType { User, Team }
    public enum AccessType { Everyone, Limited, Private }

    [AttributeUsage(AttributeTargets.All)]
    public class AllowEmptyFieldAttribute : Attribute
    {
        public AllowEmptyFieldAttribute(bool allowEmpty) { AllowEmpty = allowEmpty; }
        public bool AllowEmpty { get; }
    }

    [AttributeUsage(AttributeTargets.All)]
    public class DefaultFieldValueAttribute : Attribute
    {
        public DefaultFieldValueAttribute(object value) { DefaultValue = value; }
        public object DefaultValue { get; }
    }

    [AttributeUsage(AttributeTargets.All)]
    public class StringSizeAttribute : Attribute
    {
        public StringSizeAttribute(ushort size) { Size = size; }
        public ushort Size { get; }
    }
}

namespace Act.Framework.Contacts
{
    public class Contact : MutableEntity
    {
        public string FullName { get => Get("TBL_CONTACT.FULLNAME") as string; set => Set("TBL_CONTACT.FULLNAME", value); }
        public string FirstName { get => Get("TBL_CONTACT.FIRSTNAME") as string; set => Set("TBL_CONTACT.FIRSTNAME", value); }
        public string LastName { get => Get("TBL_CONTACT.LASTNAME") as string; set => Set("TBL_CONTACT.LASTNAME", value); }
        public string Company { get => Get("TBL_CONTACT.COMPANYNAME") as string; set => Set("TBL_CONTACT.COMPANYNAME", value); }
        public Guid CompanyID => GetLinkedCompany().Count > 0 ? GetLinkedCompany()[0].ID : Guid.Empty;

        public Companies.CompanyList GetLinkedCompany() =>
            new Companies.CompanyList(Store.All(RecordType.Company).Where(c => string.Equals(((Companies.Company)c).Name, Company, StringComparison.OrdinalIgnoreCase)));

        public void SetCompanyLink(Companies.Company company) => Company = company?.Name;
        public void SetCompanyLink(Companies.CompanyList companies) => SetCompanyLink(companies?.Count > 0 ? companies[0] : null);
        public override string ToString() => FullName;
    }

    public class ContactList : MutableEntityList
    {
        internal ContactList(IEnumerable<MutableEntity> items) : base(items) { }
        public new Contact this[int index] => (Contact)Items[index];
    }

    public class ContactFieldDescriptor : MutableEntityFieldDescriptor
    {
        internal ContactFieldDescriptor(string table, string column, string displayName, FieldDataType type, bool readOnly, Attribute[] attributes)
            : base(table, column, displayName, type, readOnly, attributes) { }
    }

    public class ContactManager : MutableEntityManager
    {
        internal ContactManager(ActFramework fw) : base(fw) { }
        IEnumerable<MutableEntity> All => Store.All(RecordType.Contact);

        public ContactFieldDescriptor[] GetContactFieldDescriptors() => MutableEntityFieldDescriptor.Of<ContactFieldDescriptor>(Store, RecordType.Contact);
        public ContactFieldDescriptor[] GetContactFieldDescriptors(FieldDataType[] types) => MutableEntityFieldDescriptor.Of<ContactFieldDescriptor>(Store, RecordType.Contact, types);
        public ContactFieldDescriptor GetContactFieldDescriptor(string name) => MutableEntityFieldDescriptor.Find<ContactFieldDescriptor>(Store, RecordType.Contact, name);
        public ContactFieldDescriptor[] GetPrimaryFieldDescriptors() => GetContactFieldDescriptors();
        public ContactFieldDescriptor[] GetSecondaryContactFieldDescriptors() => new ContactFieldDescriptor[0];

        public ContactList GetContactsByID(SortCriteria[] sort, Guid[] ids)
        {
            var found = (ids ?? new Guid[0]).Select(id => Store.Find(RecordType.Contact, id)).Where(c => c != null);
            return new ContactList(ActStore.Sort(found, sort));
        }

        public ContactList GetContacts(SortCriteria[] sort) => new ContactList(ActStore.Sort(All, sort));
        public ContactList GetContactsUsers(SortCriteria[] sort) => GetContactsByID(sort, Store.Users.Select(u => u.Contact?.ID ?? Guid.Empty).ToArray());
        public ContactList GetContactAsContactList(Contact contact) => new ContactList(new MutableEntity[] { contact });
        public Contact CreateContact() => (Contact)Store.Wrap(RecordType.Contact, null);
        public Companies.CompanyList GetLinkedCompany(Contact contact) => contact.GetLinkedCompany();
    }
}

namespace Act.Framework.Companies
{
    public class Company : MutableEntity
    {
        public string Name { get => Get("TBL_COMPANY.NAME") as string; set => Set("TBL_COMPANY.NAME", value); }

        public Contacts.ContactList GetContacts(SortCriteria[] sort) =>
            new Contacts.ContactList(ActStore.Sort(Store.All(RecordType.Contact).Where(c => string.Equals(((Contacts.Contact)c).Company, Name, StringComparison.OrdinalIgnoreCase)), sort));

        public override string ToString() => Name;
    }

    public class CompanyList : MutableEntityList
    {
        internal CompanyList(IEnumerable<MutableEntity> items) : base(items) { }
        public new Company this[int index] => (Company)Items[index];
    }

    public class CompanyFieldDescriptor : MutableEntityFieldDescriptor
    {
        internal CompanyFieldDescriptor(string table, string column, string displayName, FieldDataType type, bool readOnly, Attribute[] attributes)
            : base(table, column, displayName, type, readOnly, attributes) { }
    }

    public class CompanyManager : MutableEntityManager
    {
        internal CompanyManager(ActFramework fw) : base(fw) { }
        public CompanyFieldDescriptor[] GetCompanyFieldDescriptors() => MutableEntityFieldDescriptor.Of<CompanyFieldDescriptor>(Store, RecordType.Company);
        public CompanyFieldDescriptor[] GetCompanyFieldDescriptors(FieldDataType[] types) => MutableEntityFieldDescriptor.Of<CompanyFieldDescriptor>(Store, RecordType.Company, types);
        public CompanyFieldDescriptor[] GetPrimaryFieldDescriptors() => GetCompanyFieldDescriptors();
        public CompanyList GetCompaniesByID(SortCriteria[] sort, Guid[] ids) =>
            new CompanyList(ActStore.Sort((ids ?? new Guid[0]).Select(id => Store.Find(RecordType.Company, id)).Where(c => c != null), sort));
        public CompanyList GetCompanies(SortCriteria[] sort) => new CompanyList(ActStore.Sort(Store.All(RecordType.Company), sort));
        public CompanyList GetCompanyAsCompanyList(Company company) => new CompanyList(new MutableEntity[] { company });
        public Company CreateCompany() => (Company)Store.Wrap(RecordType.Company, null);
    }
}

namespace Act.Framework.Groups
{
    public class Group : MutableEntity
    {
        public string Name { get => Get("TBL_GROUP.NAME") as string; set => Set("TBL_GROUP.NAME", value); }
        /// <summary>
        /// Fixed to false in this stub, while the SDK reports whether the group has subgroups.
        /// </summary>
        public bool HasSubGroups => false;
        /// <summary>
        /// Empty body: the parent is ignored in this stub, while the SDK makes the group a subgroup
        /// of parent.
        /// </summary>
        public void SetParent(Group parent) { }
        internal List<Guid> Members => Get("@contacts") as List<Guid> ?? new List<Guid>();

        public Contacts.ContactList GetContacts(SortCriteria[] sort) =>
            new Contacts.ContactList(ActStore.Sort(Members.Select(id => Store.Find(RecordType.Contact, id)).Where(c => c != null), sort));

        public override string ToString() => Name;
    }

    public class GroupList : MutableEntityList
    {
        internal GroupList(IEnumerable<MutableEntity> items) : base(items) { }
        public new Group this[int index] => (Group)Items[index];
    }

    public class GroupFieldDescriptor : MutableEntityFieldDescriptor
    {
        internal GroupFieldDescriptor(string table, string column, string displayName, FieldDataType type, bool readOnly, Attribute[] attributes)
            : base(table, column, displayName, type, readOnly, attributes) { }
    }

    public class GroupManager : MutableEntityManager
    {
        internal GroupManager(ActFramework fw) : base(fw) { }
        IEnumerable<Group> All => Store.All(RecordType.Group).Cast<Group>();
        public GroupFieldDescriptor[] GetGroupFieldDescriptors() => MutableEntityFieldDescriptor.Of<GroupFieldDescriptor>(Store, RecordType.Group);
        public GroupFieldDescriptor[] GetGroupFieldDescriptors(FieldDataType[] types) => MutableEntityFieldDescriptor.Of<GroupFieldDescriptor>(Store, RecordType.Group, types);
        public GroupFieldDescriptor[] GetPrimaryFieldDescriptors() => GetGroupFieldDescriptors();
        public GroupList GetGroupsByID(SortCriteria[] sort, Guid[] ids) =>
            new GroupList(ActStore.Sort((ids ?? new Guid[0]).Select(id => Store.Find(RecordType.Group, id)).Where(g => g != null), sort));
        public GroupList GetGroups(SortCriteria[] sort) => new GroupList(ActStore.Sort(All, sort));
        public GroupList GetGroupAsGroupList(Group group) => new GroupList(new MutableEntity[] { group });
        public GroupList GetGroupsByStaticContact(Contacts.Contact contact, SortCriteria[] sort) => new GroupList(ActStore.Sort(All.Where(g => g.Members.Contains(contact.ID)), sort));
        /// <summary>
        /// Always an empty list in this stub, while the SDK returns the dynamic groups the contact
        /// belongs to.
        /// </summary>
        public GroupList GetContactDynamicGroupMembership(Contacts.Contact contact, SortCriteria[] sort) => new GroupList(new MutableEntity[0]);
        /// <summary>
        /// Always an empty list in this stub, unlike the SDK, which returns the subgroups of group.
        /// </summary>
        public GroupList GetSubGroups(Group group, SortCriteria[] sort) => new GroupList(new MutableEntity[0]);
        public Group CreateGroup() => (Group)Store.Wrap(RecordType.Group, null);
    }
}
