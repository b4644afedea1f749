// Stand-in for the Act! SDK (Act.Framework.Histories and the filter criteria), written from the plug-in's callers.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Act.Framework.Activities;
using Act.Framework.Companies;
using Act.Framework.Contacts;
using Act.Framework.Groups;
using Act.Framework.Histories;
using Act.Framework.MutableEntities;
using Act.Framework.Opportunities;
using Act.Framework.SupplementalFiles;
using Act.Shared.Collections;

namespace Act.Framework
{
    public interface IFilterCriteria { }

    public class InFilterCriteria : IFilterCriteria
    {
        public InFilterCriteria(HistoryFieldDescriptor field, int[] values) { Field = field; Values = values; }
        internal readonly HistoryFieldDescriptor Field;
        internal readonly int[] Values;
    }

    public class DateFilterCriteria : IFilterCriteria
    {
        public DateFilterCriteria(HistoryFieldDescriptor field, DateTime from, DateTime to) { Field = field; From = from; To = to; }
        internal readonly HistoryFieldDescriptor Field;
        internal readonly DateTime From, To;
    }

    public class ComparisonFilterCriteria : IFilterCriteria
    {
        public enum Operation { EqualTo, Contains }
        public ComparisonFilterCriteria(object field, Operation op, object value) { Field = field as HistoryFieldDescriptor; Op = op; Value = value; }
        internal readonly HistoryFieldDescriptor Field;
        internal readonly Operation Op;
        internal readonly object Value;
    }

    public class FilterClause : IFilterCriteria
    {
        public enum LogicalConnector { And, Or }
        public FilterClause(IFilterCriteria[] criteria, LogicalConnector connector) { Criteria = criteria; Connector = connector; }
        internal readonly IFilterCriteria[] Criteria;
        internal readonly LogicalConnector Connector;
    }
}

namespace Act.Framework.Histories
{
    public enum HistoryField { StartDateTime, HistoryTypeId, Regarding, CreateDate }
    public enum HistoryClearType { NotClear = 0, Completed = 1, Cleared = 2, None, SingleItem, All }

    public class HistoryType
    {
        internal HistoryType(int id, string name, string description, HistoryClearType clearType, bool isDefault, ActivityType activityType)
        {
            ID = id; Name = name; Description = description; ClearType = clearType; IsDefault = isDefault; ActivityType = activityType;
        }

        internal readonly ActivityType ActivityType;
        public int ID { get; }
        public int HistoryTypeId => ID;
        public string Name { get; }
        public string Description { get; }
        public HistoryClearType ClearType { get; }
        public bool IsDefault { get; }
        public string ActivityTypeName => ActivityType?.Name;
        public override string ToString() => Name;
    }

    public class HistoryFieldDescriptor
    {
        public HistoryFieldDescriptor(HistoryField field) { Field = field; }
        public HistoryField Field { get; }
        public static readonly HistoryFieldDescriptor DateCreated = new HistoryFieldDescriptor(HistoryField.CreateDate);
        public static readonly HistoryFieldDescriptor HistoryTypeID = new HistoryFieldDescriptor(HistoryField.HistoryTypeId);

        internal object GetValue(History h)
        {
            switch (Field)
            {
                case HistoryField.StartDateTime: return h.StartTime;
                case HistoryField.HistoryTypeId: return h.HistoryTypeID;
                case HistoryField.Regarding: return h.Regarding;
                default: return h.CreateDate;
            }
        }
    }

    public class HistorySortCriteria
    {
        public HistorySortCriteria(HistoryFieldDescriptor field, ListSortDirection direction) { Field = field; Direction = direction; }
        public HistoryFieldDescriptor Field { get; }
        public ListSortDirection Direction { get; }
    }

    /// <summary>A history record; CreateHistory builds it, Update stores it (or stores its changes).</summary>
    public class History : IData
    {
        ActStore store;
        internal List<Guid> Contacts = new List<Guid>(), Companies = new List<Guid>(), Groups = new List<Guid>(), Opportunities = new List<Guid>();
        internal History(ActStore store) { this.store = store; }

        public Guid ID { get; } = Guid.NewGuid();
        public Guid Id => ID;
        public HistoryType HistoryType { get; set; }
        public int HistoryTypeID => HistoryType?.ID ?? 0;
        public DateTime CreateDate { get; internal set; }
        public DateTime EditDate { get; internal set; }
        public DateTime StartTime { get; set; }
        public DateTime EndTime { get; set; }
        public DateTime Date { get => StartTime; set => StartTime = value; }
        public string Duration => (EndTime - StartTime).ToString();
        public string Regarding { get; set; }
        public string Details { get; set; }
        public string Memo { get => Details; set => Details = value; }
        public bool IsPrivate { get; set; }
        public Guid ActivityClearedId { get; internal set; }
        public Guid CreateUserID { get; internal set; }
        public Guid ManageUserID { get; internal set; }
        public string ManageUserName => store.Users.FirstOrDefault(u => u.ID == ManageUserID)?.Name;
        public Attachment Attachment { get; internal set; }
        public bool HasAttachment => Attachment != null;
        public string AttachmentFileName => Attachment?.FileName;
        public string AttachmentDisplayName => Attachment?.DisplayName;
        public OpportunityList OpportunityList => new OpportunityList(Opportunities.Select(id => store.Find(RecordType.Opportunity, id)).Where(o => o != null));

        public void Update()
        {
            lock (store)
            {
                EditDate = DateTime.Now;
                if (!store.Histories.Contains(this))
                {
                    CreateDate = EditDate;
                    store.Histories.Add(this);
                }
            }
        }
    }

    public class HistoryList : DataList<IData>
    {
        internal HistoryList(IEnumerable<History> items) : base(items) { }
        public new History this[int index] => (History)Items[index];
    }

    /// <summary>History types and records (type of ActFramework.Histories).</summary>
    public class HistoryManager : FrameworkManager
    {
        internal HistoryManager(ActFramework fw) : base(fw) { }

        public HistoryType[] GetHistoryTypes(ActivityType activityType, bool includeSystem) => GetHistoryTypes(activityType, includeSystem, false);

        /// <summary>
        /// This stub ignores includeSystem and includeInactive, while the SDK uses them to decide
        /// whether system and inactive history types are included.
        /// </summary>
        public HistoryType[] GetHistoryTypes(ActivityType activityType, bool includeSystem, bool includeInactive)
        {
            lock (Store) return Store.HistoryTypes.Where(h => h.ActivityType != null && h.ActivityType.ActivityTypeId == activityType?.ActivityTypeId).ToArray();
        }

        public HistoryType GetHistoryType(string name)
        {
            lock (Store) return Store.HistoryTypes.FirstOrDefault(h => string.Equals(h.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public History CreateHistory(ContactList contacts, GroupList groups, CompanyList companies, OpportunityList opportunities, Guid activityId,
            HistoryType type, bool isPrivate, DateTime start, DateTime end, string regarding, string details, Attachment attachment, Guid createUserId, Guid manageUserId)
        {
            if (type == null) throw new ArgumentNullException(nameof(type));
            List<Guid> Ids(MutableEntityList l) => l == null ? new List<Guid>() : l.Items.Select(e => e.ID).ToList();
            return new History(Store)
            {
                Contacts = Ids(contacts), Groups = Ids(groups), Companies = Ids(companies), Opportunities = Ids(opportunities),
                ActivityClearedId = activityId, HistoryType = type, IsPrivate = isPrivate, StartTime = start, EndTime = end,
                Regarding = regarding, Details = details, Attachment = attachment, CreateUserID = createUserId, ManageUserID = manageUserId,
            };
        }

        public History CreateHistory(Contact contact, Guid activityId, HistoryType type, bool isPrivate, DateTime start, DateTime end, string regarding, string details)
            => CreateHistory(contact, activityId, type, isPrivate, start, end, regarding, details, null, Fw.CurrentUser.ID, Fw.CurrentUser.ID);

        public History CreateHistory(Contact contact, Guid activityId, HistoryType type, bool isPrivate, DateTime start, DateTime end, string regarding, string details,
            Attachment attachment, Guid createUserId, Guid manageUserId)
            => CreateHistory(new ContactList(new MutableEntity[] { contact }), null, null, null, activityId, type, isPrivate, start, end, regarding, details, attachment, createUserId, manageUserId);

        public History CreateHistory(ContactList contacts, Guid activityId, HistoryType type, bool isPrivate, DateTime start, DateTime end, string regarding, string details,
            Attachment attachment, Guid createUserId, Guid manageUserId)
            => CreateHistory(contacts, null, null, null, activityId, type, isPrivate, start, end, regarding, details, attachment, createUserId, manageUserId);

        /// <summary>Stored histories matching every filter, in the order asked.</summary>
        public HistoryList FetchList(HistorySortCriteria[] sort, IFilterCriteria[] filters) => List(h => true, sort, filters);

        public HistoryList GetHistories(HistorySortCriteria[] sort, IFilterCriteria[] filters) => FetchList(sort, filters);

        History GetHistoryByID(Guid id)
        {
            lock (Store) return Store.Histories.FirstOrDefault(h => h.ID == id);
        }
        public HistoryList GetHistories(Activity activity) => List(h => activity != null && h.ActivityClearedId == activity.ActivityId, null, null);
        public HistoryList GetHistories(HistorySortCriteria[] sort, Contact contact, IFilterCriteria[] filters) => List(h => h.Contacts.Contains(contact.ID), sort, filters);
        public HistoryList GetHistories(HistorySortCriteria[] sort, Company company, ComponentModel.AggregationType aggregation, IFilterCriteria[] filters) => List(h => h.Companies.Contains(company.ID), sort, filters);
        public HistoryList GetHistories(HistorySortCriteria[] sort, Group group, ComponentModel.AggregationType aggregation, IFilterCriteria[] filters) => List(h => h.Groups.Contains(group.ID), sort, filters);
        public HistoryList GetHistories(HistorySortCriteria[] sort, Opportunity opportunity, IFilterCriteria[] filters) => List(h => h.Opportunities.Contains(opportunity.ID), sort, filters);

        HistoryList List(Func<History, bool> owner, HistorySortCriteria[] sort, IFilterCriteria[] filters)
        {
            List<History> found;
            lock (Store) found = Store.Histories.Where(h => owner(h) && (filters ?? new IFilterCriteria[0]).All(f => Matches(f, h))).ToList();
            IEnumerable<History> result = found;
            foreach (var s in (sort ?? new HistorySortCriteria[0]).Reverse())
                result = s.Direction == ListSortDirection.Descending
                    ? result.OrderByDescending(h => (IComparable)s.Field.GetValue(h))
                    : result.OrderBy(h => (IComparable)s.Field.GetValue(h));
            return new HistoryList(result);
        }

        static bool Matches(IFilterCriteria f, History h)
        {
            switch (f)
            {
                case InFilterCriteria i: return i.Values.Contains(Convert.ToInt32(i.Field.GetValue(h)));
                case DateFilterCriteria d: var t = (DateTime)d.Field.GetValue(h); return t >= d.From && t <= d.To;
                case ComparisonFilterCriteria c:
                    var v = Convert.ToString(c.Field?.GetValue(h)) ?? "";
                    return c.Op == ComparisonFilterCriteria.Operation.Contains
                        ? v.IndexOf(Convert.ToString(c.Value), StringComparison.OrdinalIgnoreCase) >= 0
                        : string.Equals(v, Convert.ToString(c.Value), StringComparison.OrdinalIgnoreCase);
                case FilterClause fc:
                    return fc.Connector == FilterClause.LogicalConnector.Or ? fc.Criteria.Any(x => Matches(x, h)) : fc.Criteria.All(x => Matches(x, h));
                default: return true;
            }
        }
    }
}
