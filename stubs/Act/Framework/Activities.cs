// Stand-in for the Act! SDK (Act.Framework.Activities, .ActivitySeries, .ActivityAccessors, .CalendarDelegates), written from the plug-in's callers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using Act.Framework.Contacts;
using Act.Framework.Histories;
using Act.Framework.MutableEntities;
using Act.Shared.Collections;

namespace Act.Framework.Activities
{
    public class ActivityType
    {
        internal ActivityType(int id, string name, string description) { ActivityTypeId = id; Name = name; Description = description; }
        public int ActivityTypeId { get; }
        public string Name { get; internal set; }
        public string Description { get; internal set; }
        public Image Image { get; internal set; }
        public override string ToString() => Name;
    }

    /// <summary>A history type to create with an activity type, or an existing one to keep.</summary>
    public class BareCustomHistoryType
    {
        internal readonly HistoryType Existing;
        public BareCustomHistoryType(HistoryType existing) : this(existing.Name, existing.Description, existing.ClearType, existing.IsDefault) { Existing = existing; }
        public BareCustomHistoryType(string name, string description, HistoryClearType clearType, bool isDefault)
        {
            Name = name; Description = description; ClearType = clearType; IsDefault = isDefault;
        }
        public string Name { get; }
        public string Description { get; }
        public HistoryClearType ClearType { get; }
        public bool IsDefault { get; }
    }

    public enum StandardActivityType { Call, Meeting, ToDo, Personal, Vacation, Email, Marketing }
    public enum FirstInstanceRestriction { Open, All }
    public enum ActivityField { ActivityType, OccurDates, EndDate, StartTime, IsCleared, Regarding }

    public class ActivityPriority { public string Name { get; set; } }
    public class ActivityContact { public string FirstName { get; set; } public string LastName { get; set; } }

    public class ActivityContactCollection : IEnumerable
    {
        readonly List<Contact> items = new List<Contact>();
        public void Add(Contact contact) => items.Add(contact);
        public void Clear() => items.Clear();
        public IEnumerator GetEnumerator() => items.Select(c => new ActivityContact { FirstName = c.FirstName, LastName = c.LastName }).GetEnumerator();
    }

    public interface IActivity
    {
        DateTime OccurTime { get; }
        DateTime OccurEndTime { get; }
        string Details { get; set; }
        string ScheduledWithCompany { get; }
        string ScheduledBy { get; }
        string Location { get; set; }
        string ScheduledFor { get; }
        string ScheduledWithPhone { get; }
        string ScheduledWith { get; }
        ActivityType Type { get; }
        string Duration { get; }
        string TimeAndDurationString { get; }
        ActivityPriority Priority { get; set; }
        string Regarding { get; set; }
        ActivityContactCollection ActivityContacts { get; }
        Guid OrganizeUserId { get; }
    }

    public class Activity : IActivity
    {
        public DateTime OccurTime { get; set; }
        public DateTime OccurEndTime { get; set; }
        public DateTime StartTime { get => OccurTime; set => OccurTime = value; }
        public string Details { get; set; }
        public string ScheduledWithCompany { get; set; }
        public string ScheduledBy { get; set; }
        public string Location { get; set; }
        public string ScheduledFor { get; set; }
        public string ScheduledWithPhone { get; set; }
        public string ScheduledWith { get; set; }
        public ActivityType Type { get; set; }
        public string Duration => ActivityDateTimeUtilities.DurationString(OccurEndTime - OccurTime, false);
        public string TimeAndDurationString => OccurTime.ToString("g") + " " + Duration;
        public ActivityPriority Priority { get; set; } = new ActivityPriority();
        public string Regarding { get; set; }
        public ActivityContactCollection ActivityContacts { get; } = new ActivityContactCollection();
        public Guid OrganizeUserId { get; set; }
        public Guid ActivityId { get; set; } = Guid.NewGuid();
        public Guid ActivitySeriesAppliedId { get; set; }
        public string ExternalId { get; set; }
        public bool IsCleared { get; set; }
        /// <summary>
        /// Update does nothing in this stub, so changes to an activity are not saved anywhere,
        /// unlike the Act! framework, which writes the edited activity back to the database.
        /// </summary>
        public void Update() { }
        public void SetOpportunities(Opportunities.OpportunityList list) { }
    }

    public class ActivityTemplate : Activity
    {
        public bool IsTimeless { get; set; }
        public bool IsAlarmed { get; set; }
        public int LeadMinutes { get; set; }
        public Color BannerColor { get; set; }
        public void SetCompanies(Companies.CompanyList list) { }
        public void SetGroups(Groups.GroupList list) { }
    }

    public class ActivityList : IEnumerable
    {
        readonly List<Activity> items;
        internal ActivityList(IEnumerable<Activity> items) { this.items = items.ToList(); }
        public int Count => items.Count;
        public Activity this[int index] => items[index];
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class ActivityFieldDescriptor { public ActivityFieldDescriptor(ActivityField field) { Field = field; } public ActivityField Field { get; } }
    public class ActivitySortCriteria { public ActivitySortCriteria(ActivityFieldDescriptor field, ListSortDirection direction) { } }
    public interface IActivityFilterCriteria { }
    public class ActivityInFilterCriteria : IActivityFilterCriteria
    {
        public ActivityInFilterCriteria(ActivityFieldDescriptor field, int[] values) { }
        public ActivityInFilterCriteria(ActivityFieldDescriptor field, bool[] values) { }
    }
    public class ActivityDateFilterCriteria : IActivityFilterCriteria { public ActivityDateFilterCriteria(ActivityFieldDescriptor field, DateTime from, DateTime to) { } }
    public class ActivityComparisonFilterCriteria : IActivityFilterCriteria { public ActivityComparisonFilterCriteria(ActivityFieldDescriptor field, ComparisonFilterCriteria.Operation op, object value) { } }

    public static class ActivityDateTimeUtilities
    {
        public static TimeSpan ParseDurationString(string text) => TimeSpan.TryParse(text, out var t) ? t : TimeSpan.Zero;
        public static string DurationString(TimeSpan duration, bool abbreviate) => duration.ToString();
    }

    /// <summary>Activity types with their history types (type of ActFramework.Activities).</summary>
    public class ActivityManager : FrameworkManager
    {
        internal ActivityManager(ActFramework fw) : base(fw) { }

        public DateTime MAX_SMALL_DATE_TIME => new DateTime(2079, 6, 6);

        public ActivityType[] GetActivityTypes() => GetActivityTypes(true);
        public ActivityType[] GetActivityTypes(bool includeSystem) { lock (Store) return Store.ActivityTypes.ToArray(); }

        public ActivityType GetActivityType(string name)
        {
            lock (Store) return Store.ActivityTypes.FirstOrDefault(a => string.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public ActivityType GetActivityType(StandardActivityType type) => GetActivityType(type == StandardActivityType.ToDo ? "To-do" : type.ToString());

        /// <summary>Adds an activity type and one history type per result.</summary>
        public void InsertCustomActivityType(string name, string description, Image image, bool isActive, BareCustomHistoryType[] historyTypes)
        {
            lock (Store)
            {
                if (GetActivityType(name) != null) throw new InvalidOperationException("An activity type named " + name + " already exists.");
                var at = new ActivityType(Store.NextTypeId(), name, description) { Image = image };
                Store.ActivityTypes.Add(at);
                SaveHistoryTypes(at, historyTypes);
            }
        }

        /// <summary>Saves the type; its history types become exactly the ones given (existing ones kept, new ones created).</summary>
        public void SaveActivityType(ActivityType activityType, bool isActive, BareCustomHistoryType[] historyTypes)
        {
            lock (Store)
            {
                if (!Store.ActivityTypes.Contains(activityType)) throw new InvalidOperationException("Unknown activity type " + activityType?.Name);
                Store.HistoryTypes.RemoveAll(h => h.ActivityType == activityType);
                SaveHistoryTypes(activityType, historyTypes);
            }
        }

        public void UpdateCustomActivityType(ActivityType activityType, bool isActive, BareCustomHistoryType[] historyTypes) => SaveActivityType(activityType, isActive, historyTypes);

        void SaveHistoryTypes(ActivityType at, BareCustomHistoryType[] historyTypes)
        {
            foreach (var b in historyTypes ?? new BareCustomHistoryType[0])
                Store.HistoryTypes.Add(b.Existing != null && b.Existing.ActivityType == at ? b.Existing
                    : new HistoryType(Store.NextTypeId(), b.Name, b.Description, b.ClearType, b.IsDefault, at));
        }

        public ContactList ActivityContactsAsContactList(IActivity activity, SortCriteria[] sort) => new ContactList(new MutableEntity[0]);
        public ActivityTemplate CreateActivity(ActivityType type, DateTime start, DateTime end, Guid scheduledFor) =>
            new ActivityTemplate { Type = type, OccurTime = start, OccurEndTime = end, OrganizeUserId = scheduledFor };
        public ActivityList GetActivityInstancesByActivityId(Guid[] ids) => new ActivityList(new Activity[0]);
        /// <summary>
        /// This stub always returns an empty list and ignores the sort, filters and date range,
        /// whereas the Act! framework returns the stored activities that match them.
        /// </summary>
        public ActivityList GetActivityList(ActivitySortCriteria sort, IActivityFilterCriteria[] filters, DateTime from, DateTime to) => new ActivityList(new Activity[0]);
        public Activity[] GetActivitiesForCalendar(IActivityFilterCriteria[] filters, ActivityAccessors.ActivityAccessor[] accessors, bool flag, DateTime from, DateTime to) => new Activity[0];
        /// <summary>
        /// Always empty here, whatever the contact, filters or restriction; the Act! framework
        /// lists that contact's scheduled activities.
        /// </summary>
        public ActivityList GetActivitiesForContact(ActivitySortCriteria sort, IActivityFilterCriteria[] filters, Contact contact, FirstInstanceRestriction restriction) => new ActivityList(new Activity[0]);
        /// <summary>
        /// Deleting does nothing in this stub, so the activity stays wherever the caller holds it,
        /// unlike the Act! framework, which removes it from the database.
        /// </summary>
        public void DeleteActivity(Activity activity, ActivityAccessors.ActivityAccessor accessor, bool flag) { }
    }
}

namespace Act.Framework.ActivityAccessors
{
    public class ActivityAccessor { }
}

namespace Act.Framework.CalendarDelegates
{
    public enum CalendarAccessLevel { None, Full }
    public class UserCalendarDelegate { public Guid RoleID { get; set; } public CalendarAccessLevel CalendarAccessLevel { get; set; } }
    public class CalendarDelegateGrantor : ActivityAccessors.ActivityAccessor { }

    public class CalendarDelegateManager : FrameworkManager
    {
        internal CalendarDelegateManager(ActFramework fw) : base(fw) { }
        public UserCalendarDelegate[] UserDelegateList() => new UserCalendarDelegate[0];
        public void UpdateDelegateAccess(Guid userId, UserCalendarDelegate[] delegates) { }
        public CalendarDelegateGrantor GetCalendarDelegateGrantorByAccessorId(Guid id) => new CalendarDelegateGrantor();
        public CalendarDelegateGrantor UserAsDelegationGrantor() => new CalendarDelegateGrantor();
    }
}

namespace Act.Framework.ActivitySeries
{
    public class ActivitySeriesItem
    {
        public CalendarDelegates.CalendarDelegateGrantor Organizer { get; set; }
        public Activities.ActivityContactCollection ActivityContacts { get; } = new Activities.ActivityContactCollection();
        public string Regarding { get; set; }
    }

    public class ActivitySeriesItemList : IEnumerable
    {
        readonly List<ActivitySeriesItem> items = new List<ActivitySeriesItem>();
        public int Count => items.Count;
        public ActivitySeriesItem this[int index] => items[index];
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class ActivitySeries
    {
        public string Name { get; set; }
        public ActivitySeriesItemList Items { get; } = new ActivitySeriesItemList();
    }

    public class ActivitySeriesList : IEnumerable
    {
        public IEnumerator GetEnumerator() => new ActivitySeries[0].GetEnumerator();
    }

    public class ActivitySeriesManager : FrameworkManager
    {
        internal ActivitySeriesManager(ActFramework fw) : base(fw) { }
        public ActivitySeriesList GetActivitySeriesTemplates() => new ActivitySeriesList();
        /// <summary>
        /// Always false in this stub, so any series name looks free; the Act! framework checks the
        /// name against the saved series templates.
        /// </summary>
        public bool ActivitySeriesNameExists(string name) => false;
        /// <summary>
        /// Scheduling a series creates no activities in this stub, while the Act! framework
        /// schedules each item of the series from the anchor date.
        /// </summary>
        public void ScheduleActivitySeries(ActivitySeries series, DateTime anchor) { }
    }
}
