// Stand-in for the Act! SDK (Act.Framework.Database and Act.Framework.ActDatabase: fields, locks, sessions), written from the plug-in's callers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Act.Framework.MutableEntities;

namespace Act.Framework.Database
{
    public enum FieldDataType { Character, InitialCaps, Lowercase, Uppercase, Email, Memo, Phone, Number, Integer, Currency, Decimal, YesNo, Bool = YesNo, Date, DateTime, Time, AnnualEvent, URL }
    public enum FieldProperty { Length, DefaultValue, Mask, PickList, DecimalPrecision, Precision }
    public enum DatabaseLockReason { Maintenance, UserAction }
    public enum FieldSecurityAccessEnum { None, Read, Write }

    /// <summary>Field schema as the field-definition API sees it; Fields.Save adds or changes the record field.</summary>
    public class FieldDescriptor
    {
        public FieldDescriptor(string name, RecordType recordType, FieldDataType type) : this(name, name, recordType, type) { }

        public FieldDescriptor(string name, string alias, RecordType recordType, FieldDataType type)
        {
            Name = name; Alias = alias; RecordType = recordType; DataType = type; AllowEmpty = true; IsRemovable = true;
        }

        internal MutableEntityFieldDescriptor Saved;
        public string Name { get; set; }
        public string Alias { get; set; }
        public RecordType RecordType { get; }
        public FieldDataType DataType { get; }
        public bool IsPrimary { get; set; }
        public bool IsTracked { get; set; }
        public bool IsReadOnly { get; set; }
        public bool AllowEmpty { get; set; }
        public bool IsRemovable { get; internal set; }
        public int VirtualTypeID { get; set; }
        public FieldDescriptorAttributeCollection Attributes { get; } = new FieldDescriptorAttributeCollection();
        public override string ToString() => Name;

        public class FieldDescriptorAttributeCollection
        {
            readonly Dictionary<FieldProperty, FieldDescriptorAttribute> items = new Dictionary<FieldProperty, FieldDescriptorAttribute>();
            public FieldDescriptorAttribute this[FieldProperty p]
            {
                get => items.TryGetValue(p, out var a) ? a : null;
                set => items[p] = value;
            }
        }
    }

    public abstract class FieldDescriptorAttribute : Attribute { }
    public class LengthAttribute : FieldDescriptorAttribute { public LengthAttribute(int length) { Length = length; } public int Length { get; } }
    public class DefaultValueAttribute : FieldDescriptorAttribute { public DefaultValueAttribute(object value) { Value = value; } public object Value { get; } }
    public class MaskAttribute : FieldDescriptorAttribute { public MaskAttribute(string mask) { Mask = mask; } public string Mask { get; } }
    public class DecimalPrecisionAttribute : FieldDescriptorAttribute { public DecimalPrecisionAttribute(int left, int right) { Left = left; Right = right; } public int Left { get; } public int Right { get; } }

    public class PickListAttribute : FieldDescriptorAttribute
    {
        public PickListAttribute(PickLists.PickList pickList, bool limitToList, bool allowMultiple, bool allowEdit, bool showDescription) { PickList = pickList; }
        public PickLists.PickList PickList { get; }
    }

    public class AddressTemplate { public int ID { get; set; } }

    public class FieldDescriptorCollection : IEnumerable<FieldDescriptor>
    {
        readonly List<FieldDescriptor> items;
        internal FieldDescriptorCollection(IEnumerable<FieldDescriptor> items) { this.items = items.ToList(); }
        public int Count => items.Count;
        public IEnumerator<FieldDescriptor> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
    }

    public class FieldSecurityAccessListItem
    {
        internal FieldSecurityAccessListItem(FieldDescriptor field, string id, string name, char kind, int access) { }
    }

    /// <summary>Schema changes (type of ActFramework.Fields); they need the database locked by this session.</summary>
    public class FieldDescriptorManager : FrameworkManager
    {
        internal FieldDescriptorManager(ActFramework fw) : base(fw) { }

        void RequireLock()
        {
            if (Store.LockOwner != Fw)
                throw new InvalidOperationException("The database must be locked before its fields are changed.");
        }

        public FieldDescriptorCollection GetFields(RecordType rt)
        {
            lock (Store)
                return new FieldDescriptorCollection(Store.Fields[rt].Select(f => new FieldDescriptor(f.DisplayName, rt, f.ACTFieldType)
                {
                    Saved = f, IsReadOnly = f.IsReadOnly, IsRemovable = f.ColumnName.StartsWith("CUST_"),
                }));
        }

        public void Save(FieldDescriptor fd)
        {
            lock (Store)
            {
                RequireLock();
                var list = Store.Fields[fd.RecordType];
                int at = fd.Saved == null ? -1 : list.IndexOf(fd.Saved);
                if (at < 0 && list.Any(f => string.Equals(f.DisplayName, fd.Name, StringComparison.OrdinalIgnoreCase)))
                    throw new InvalidOperationException("A field named " + fd.Name + " already exists.");
                string column = at >= 0 ? fd.Saved.ColumnName : "CUST_" + new string(fd.Name.ToUpperInvariant().Select(c => char.IsLetterOrDigit(c) ? c : '_').ToArray());
                var size = fd.Attributes[FieldProperty.Length] as LengthAttribute;
                var def = fd.Attributes[FieldProperty.DefaultValue] as DefaultValueAttribute;
                var saved = MutableEntityFieldDescriptor.Create(fd.RecordType, ActStore.MainTable[fd.RecordType], column, fd.Name, fd.DataType,
                    fd.IsReadOnly, size?.Length ?? 255, fd.AllowEmpty, ActStore.Coerce(fd.DataType, def?.Value));
                if (at >= 0) list[at] = saved; else list.Add(saved);
                fd.Saved = saved;
            }
        }

        public void Delete(FieldDescriptor fd)
        {
            lock (Store)
            {
                RequireLock();
                Store.Fields[fd.RecordType].Remove(fd.Saved);
            }
        }

        /// <summary>
        /// Field security is not recorded in this stub, so the access level given is dropped; the
        /// Act! framework stores it as the field's default access.
        /// </summary>
        public void SecuritySetDefaultAccess(FieldDescriptor fd, FieldSecurityAccessEnum access) { }
        public void SecuritySetTeams(FieldDescriptor fd, FieldSecurityAccessListItem[] items) { }
    }

    public delegate void DatabaseLockEventHandler(object sender, DatabaseLockInformation databaseLockInformation);

    public class DatabaseLockInformation : ActDatabase.DatabaseLockInformation
    {
        internal DatabaseLockInformation(DatabaseLockType type) : base(type) { }
    }

    /// <summary>Database lock (type of ActFramework.Database): one session may hold it while no other session is open.</summary>
    public class DatabaseManager : FrameworkManager
    {
        internal DatabaseManager(ActFramework fw) : base(fw) { }

        public event DatabaseLockEventHandler AfterDatabaseLock;
        public string DatabasePath => Store.WorkgroupPath;

        public bool CanILockImmediately()
        {
            lock (Store) return (Store.LockOwner == null || Store.LockOwner == Fw) && Store.Sessions.All(s => s == Fw);
        }

        public void LockDatabase(DatabaseLockReason reason, string message)
        {
            lock (Store)
            {
                if (!CanILockImmediately()) throw new InvalidOperationException("The database is in use by other users.");
                Store.LockOwner = Fw;
                Store.LockReason = message ?? reason.ToString();
            }
        }

        /// <summary>Takes the lock once no other session holds it, then raises AfterDatabaseLock.</summary>
        public void ForceLocking(DatabaseLockReason reason)
        {
            lock (Store)
            {
                if (Store.LockOwner != null && Store.LockOwner != Fw) throw new InvalidOperationException("The database is locked by another user.");
                Store.LockOwner = Fw;
                Store.LockReason = reason.ToString();
            }
            AfterDatabaseLock?.Invoke(this, new DatabaseLockInformation(DatabaseLockType.Locked));
        }

        public void UnlockDatabase()
        {
            lock (Store) if (Store.LockOwner == Fw) Store.LockOwner = null;
        }

        public void RemoveLocks()
        {
            lock (Store) Store.LockOwner = null;
        }
    }
}

namespace Act.Framework.ActDatabase
{
    public class DatabaseLockInformation
    {
        internal DatabaseLockInformation(DatabaseLockType type) { LockType = type; }
        public DatabaseLockType LockType { get; }
    }

    public class SessionUser
    {
        public string UserName { get; internal set; }
        public Guid UserId { get; internal set; }
    }

    /// <summary>Database facts and open sessions (type of ActFramework.ActDatabase).</summary>
    public class ActDatabaseManager : FrameworkManager
    {
        internal ActDatabaseManager(ActFramework fw) : base(fw) { }
        public string SchemaVersion => Store.Schema;
        /// <summary>
        /// Always false here, so IsRemote is false too; the Act! framework reports whether the open
        /// database is a synchronizing subscriber copy.
        /// </summary>
        public bool IsSubscriber => false;
        public bool IsRemote => IsSubscriber;

        public int GetActiveUsersCount()
        {
            lock (Store) return Store.Sessions.Count;
        }

        public SessionUser[] GetSessionUsers()
        {
            lock (Store) return Store.Sessions.Select(s => new SessionUser { UserName = s.CurrentUser.Name, UserId = s.CurrentUser.ID }).ToArray();
        }

        public DatabaseLockInformation RetrieveDatabaseLockInfo()
        {
            lock (Store) return new Database.DatabaseLockInformation(Store.LockOwner == null ? DatabaseLockType.Unlocked : DatabaseLockType.Locked);
        }
    }
}
