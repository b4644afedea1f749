/*
 * Wraps the Act! framework's activity manager with helpers that look up activity types, read
 * activities and their contacts, format single activity fields as text, schedule activities and
 * activity series, and delete open activities. Every method goes through the ActFramework
 * reference taken from the ActLibrary at construction, and a few read ac.actfwk directly. Most
 * scheduling overloads follow the same order: CreateActivity, attach contacts, companies, groups
 * or opportunities, set text, timeless and alarm flags, then Update to save. Series helpers tag
 * each item's Regarding with an "SMSSERIESID=<id>~;" prefix, and clear_ActivitySeriesActivities
 * later matches on that prefix to find and delete the activities.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Act.Framework;
using Act.Framework.Activities;
using Act.Shared.Collections;
using Act.Framework.Contacts;
using Act.Framework.Companies;
using Act.Framework.Opportunities;
using Act.Framework.Groups;
using Act.Framework.Users;
using Act.Framework.Histories;
using Act.Framework.CalendarDelegates;
using Act.Framework.ActivityAccessors;
using System.Drawing;
using Act.Framework.ActivitySeries;

namespace IxviVex
{

    /// <summary>
    /// Holds no state of its own beyond the two framework references, so one instance can serve any
    /// number of calls.
    /// </summary>
    public class Activities
    {
        /// <summary>
        /// Kept so that some methods can read ac.actfwk at call time, while the rest use the cached
        /// actfwk field.
        /// </summary>
        private ActLibrary ac;

        /// <summary>
        /// Copied once in the constructor, so a later reassignment of ac.actfwk is seen only by the
        /// methods that read ac.actfwk directly.
        /// </summary>
        Act.Framework.ActFramework actfwk;

        /// <summary>
        /// actLibrary must be non-null and already hold a connected framework, because its actfwk
        /// is read here straight away.
        /// </summary>
        public Activities(ActLibrary actLibrary)
        {
            ac = actLibrary;

            actfwk = ac.actfwk;
        }

        /// <summary>
        /// Returns the first type whose name matches exactly and case-sensitively, or null when
        /// none matches.
        /// </summary>
        public ActivityType GetActivityType(string activityTypeName)
        {
            ActivityType[] ats;
            ActivityType matchedType = null;

            try
            {
                // The framework's own lookup is tried first, and any exception it throws is
                // swallowed so that the manual scan below still runs.
                ActivityType act = actfwk.Activities.GetActivityType(activityTypeName);
                if (act != null)
                {
                    return act;
                }
            }
            catch { }

            // Fallback path: fetch the full type list and compare names one by one.
            ats = ((ActivityManager)(actfwk.Activities)).GetActivityTypes(true);

            foreach (ActivityType at in ats)
            {
                // Uses ordinal string equality, so "meeting" does not match a type named
                // "Meeting".
                if ((string)at.Name == activityTypeName)
                {
                    matchedType = at;
                    break;
                }
            }

            return matchedType;
        }

        /// <summary>
        /// Inserts a custom activity type that borrows its icon from an existing type and carries
        /// the given result names, then reads the type back by name.
        /// </summary>
        public ActivityType newCustomActivityType(string _ActivityName, string[] _ActivityResults)
        {
            // Only the image of this type is used, for the new type's icon, with Meeting tried
            // first, then Call, then whatever type the framework lists first.
            ActivityType ActivityType_Meeting = GetActivityType("Meeting");

            if (ActivityType_Meeting == null)
            {
                ActivityType_Meeting = GetActivityType("Call");
            }

            if (ActivityType_Meeting == null)
            {
                // Indexing [0] throws if the framework reports no activity types at all.
                ActivityType_Meeting = ac.actfwk.Activities.GetActivityTypes()[0];
            }

            //Activity Results
            BareCustomHistoryType[] BCHT_actresults = new BareCustomHistoryType[_ActivityResults.Length];

            // Each result name becomes one custom history type, and its position decides the clear
            // type and flag passed in.
            for (int i = 0; i < _ActivityResults.Length; i++)
            {
                // Index 0 gets clear type 1 and flag true, the last index gets clear type 2, and
                // all others get 0. For ["A","B","C"] that is 1/true, 0/false, 2/false. With a
                // single entry only the first branch runs, so no entry gets 2. An empty array
                // produces no results.
                if (i == 0)
                    BCHT_actresults[i] = new BareCustomHistoryType(_ActivityResults[i], "", (HistoryClearType)1, true);
                else if (i == _ActivityResults.Length - 1)
                    BCHT_actresults[i] = new BareCustomHistoryType(_ActivityResults[i], "", (HistoryClearType)2, false);
                else
                    BCHT_actresults[i] = new BareCustomHistoryType(_ActivityResults[i], "", (HistoryClearType)0, false);
            }

            ((ActivityManager)(actfwk.Activities)).InsertCustomActivityType(_ActivityName, "", ActivityType_Meeting?.Image, true, BCHT_actresults);

            // The return value is whatever the name lookup finds after the insert, and it is null
            // if the new type cannot be found by that name.
            ActivityType addedActType = GetActivityType(_ActivityName);

            return addedActType;
        }

        /// <summary>
        /// Resolves one of the framework's built-in types directly, without any name matching.
        /// </summary>
        public ActivityType GetActivityType(StandardActivityType standardActivityType)
        {
            return (ActivityType)((ActivityManager)(actfwk.Activities)).GetActivityType(standardActivityType);
        }

        /// <summary>
        /// Builds a new list on every call, so a caller can change the returned list without
        /// affecting later calls.
        /// </summary>
        public List<string> GetActivityFieldnames()
        {
            List<string> activityfields = new List<string>()  {
                "Code","Account Name","Contact/Lead", "Assigned to","Regarding", "Comments", "Activity Type", "Phone", 
                "Fax", "Email", "Web Site", "Activity Date", "Date Cleared", "Call Result", "Priority", "ID", 
                    "EndTime", "ActivityIsRecurring", "Repeat To", "TimeZone", "AlarmSet", "AlarmTime" };
            return activityfields;
        }

        /// <summary>
        /// Formats one property of the activity as text, chosen by a hash of fieldName. Names that
        /// hash to no case give an empty string. myTimezone defaults to null, so callers must pass
        /// a zone for the cases that read it.
        /// </summary>
        public string GetField_String(IActivity activity, string fieldName, TimeZoneInfo myTimezone = default(TimeZoneInfo))
        {
            string fieldValue = string.Empty;
            TimeSpan zoneOffset;
            DateTime hack;

            uint hashf;

            // The name is hashed once and the switch compares 32-bit constants. Any other string
            // with the same hash would select the same case.
            hashf = ComputeStringHash(fieldName);

            switch (hashf)
            {
                case 8069020:
                    {
                        // The offset is taken at the activity's start time, so the same zone can
                        // give different values on either side of a daylight-saving change.
                        zoneOffset = myTimezone.GetUtcOffset(activity.OccurTime);
                        // A plus sign is added only for positive offsets: −5 h gives "-5", +5.5 h
                        // gives "+5.5", and zero gives "0" with no sign.
                        fieldValue = string.Format("{0}{1}", zoneOffset.TotalHours > 0 ? "+" : "", zoneOffset.TotalHours);
                        break;
                    }
                case 247611973:
                    {
                        // Details are passed through Converters.ToPlainText rather than returned
                        // as stored.
                        fieldValue = Converters.ToPlainText(activity.Details);
                        break;
                    }
                case 442725889:
                    {
                        // Date and time cases pass the start or end time through
                        // Converters.ChangeTimezone with the given zone first, then use the
                        // culture-dependent short date or short time format.
                        hack = Converters.ChangeTimezone(activity.OccurTime, myTimezone);
                        fieldValue = hack.ToShortDateString();
                        break;
                    }
                case 650443303:
                    {
                        fieldValue = activity.ScheduledWithCompany;
                        break;
                    }
                case 711771863:
                    {
                        hack = Converters.ChangeTimezone(activity.OccurEndTime, myTimezone);
                        fieldValue = hack.ToShortTimeString();
                        break;
                    }
                case 1515617509:
                    {
                        fieldValue = activity.ScheduledBy;
                        break;
                    }
                case 1539345862:
                    {
                        fieldValue = activity.Location;
                        break;
                    }
                // Picks the daylight or standard display name depending on whether the start time
                // falls in daylight saving time in that zone.
                case 2288025868:
                    {
                        //Time zone display
                        fieldValue = (myTimezone.IsDaylightSavingTime(activity.OccurTime)) ? myTimezone.DaylightName : myTimezone.StandardName;
                        break;
                    }
                case 2441943575:
                    {
                        fieldValue = activity.ScheduledFor;
                        break;
                    }
                case 2686799932:
                    {
                        fieldValue = activity.ScheduledWithPhone;
                        break;
                    }
                case 2804488512:
                    {
                        fieldValue = activity.ScheduledWith;
                        break;
                    }
                case 3333388522:
                    {
                        hack = Converters.ChangeTimezone(activity.OccurEndTime, myTimezone);
                        fieldValue = hack.ToShortDateString();
                        break;
                    }
                case 3455728748:
                    {
                        hack = Converters.ChangeTimezone(activity.OccurTime, myTimezone);
                        fieldValue = hack.ToShortTimeString();
                        break;
                    }
                // Same daylight or standard choice as above, but the name is shortened by
                // Converters.ToInitials.
                case 3467528002:
                    {
                        //Time zone abbreviation
                        fieldValue = (myTimezone.IsDaylightSavingTime(activity.OccurTime)) ? Converters.ToInitials(myTimezone.DaylightName) : Converters.ToInitials(myTimezone.StandardName);
                        break;
                    }
                // Reads through activity.Type, so an activity whose Type is null throws here.
                case 3512062061:
                    {
                        fieldValue = (string)activity.Type.Name;
                        break;
                    }
                case 3569830189:
                    {
                        fieldValue = activity.Duration;
                        break;
                    }
                case 3800900468:
                    {
                        fieldValue = activity.TimeAndDurationString;
                        break;
                    }
                case 3868041001:
                    {
                        fieldValue = activity.Priority.Name;
                        break;
                    }
                case 4181152214:
                    {
                        fieldValue = activity.Regarding;
                        break;
                    }
                // Unrecognised names, and a null name (hash 0), fall through to an empty string
                // rather than an exception.
                default:
                    {
                        fieldValue = string.Empty;
                        break;
                    }
            }


            return fieldValue;

        }

        /// <summary>
        /// 32-bit FNV-1a hash: start from the offset basis, then for each UTF-16 char XOR it in and
        /// multiply by the FNV prime. Null returns 0.
        /// </summary>
        private static uint ComputeStringHash(string text)
        {
            uint hash = 0;
            if (text != null)
            {
                hash = 2166136261;
                for (int i = 0; i < text.Length; i++)
                {
                    // The uint product wraps modulo 2^32 in an unchecked context. Example: "a"
                    // gives (0x61 ^ 0x811C9DC5) × 16777619 = 0xE40C292C.
                    hash = (text[i] ^ hash) * 16777619;
                }
            }
            return hash;
        }

        #region Activity_Getters
        /// <summary>
        /// Returns activities sorted by occurrence date, ascending, optionally limited to the given
        /// types. A null or empty type list applies no type filter.
        /// </summary>
        public ActivityList GetActivities(DateTime? scheduledFrom, DateTime? scheduledTo, List<ActivityType> activityTypes)
        {
            List<int> activityTypeIds = new List<int>();
            if (activityTypes != null && activityTypes.Count > 0)
                foreach (ActivityType at in activityTypes)
                    activityTypeIds.Add(at.ActivityTypeId);

            // With no start date the query runs from the current moment to the framework's maximum
            // date, and scheduledTo is ignored even if it is set.
            if (!scheduledFrom.HasValue)
            {
                IActivityFilterCriteria[] activityFilterCriteria;
                if (activityTypeIds.Count > 0)
                    activityFilterCriteria = new IActivityFilterCriteria[] { new ActivityInFilterCriteria(new ActivityFieldDescriptor(ActivityField.ActivityType), activityTypeIds.ToArray()) };
                else
                    activityFilterCriteria = new IActivityFilterCriteria[0];
                return actfwk.Activities.GetActivityList(new ActivitySortCriteria(new ActivityFieldDescriptor(ActivityField.OccurDates), System.ComponentModel.ListSortDirection.Ascending),
                                                         activityFilterCriteria, DateTime.Now, actfwk.Activities.MAX_SMALL_DATE_TIME);
            }
            else
            {
                // An open-ended range is capped at the framework's maximum small date time.
                if(!scheduledTo.HasValue)
                    scheduledTo = actfwk.Activities.MAX_SMALL_DATE_TIME;

                IActivityFilterCriteria[] activityFilterCriteria;
                if (activityTypeIds.Count > 0)
                    activityFilterCriteria = new IActivityFilterCriteria[] {new ActivityInFilterCriteria(new ActivityFieldDescriptor(ActivityField.ActivityType), activityTypeIds.ToArray()),
                                                                            new ActivityDateFilterCriteria( new ActivityFieldDescriptor( ActivityField.OccurDates ), scheduledFrom.Value, scheduledTo.Value) };
                else
                    activityFilterCriteria = new IActivityFilterCriteria[] { new ActivityDateFilterCriteria( new ActivityFieldDescriptor( ActivityField.OccurDates ), scheduledFrom.Value, scheduledTo.Value) };
                // The date filter uses [from, to], while the list's own window runs from
                // scheduledFrom to the maximum date. The filter is what limits the end.
                return actfwk.Activities.GetActivityList(new ActivitySortCriteria(new ActivityFieldDescriptor(ActivityField.OccurDates), System.ComponentModel.ListSortDirection.Ascending), activityFilterCriteria, scheduledFrom.Value, actfwk.Activities.MAX_SMALL_DATE_TIME);
            }
        }

        /// <summary>
        /// Returns calendar activities whose end date lies between endDateStart and endDateEnd, as
        /// seen through the given accessors, optionally limited to the given types.
        /// </summary>
        public Activity[] GetActivitiesEnding(DateTime endDateStart, DateTime endDateEnd, List<ActivityType> activityTypes, ActivityAccessor[] activityAccessors)
        {
            List<int> activityTypeIds = new List<int>();
            if (activityTypes != null && activityTypes.Count > 0)
                foreach (ActivityType at in activityTypes)
                    activityTypeIds.Add(at.ActivityTypeId);

            IActivityFilterCriteria[] activityFilterCriteria;
            if (activityTypeIds.Count > 0)
                activityFilterCriteria = new IActivityFilterCriteria[] { 
                    new ActivityInFilterCriteria(new ActivityFieldDescriptor(ActivityField.ActivityType), activityTypeIds.ToArray()) ,
                    new ActivityDateFilterCriteria(new ActivityFieldDescriptor(ActivityField.EndDate),endDateStart,endDateEnd)  };
            else
                activityFilterCriteria = new IActivityFilterCriteria[] { new ActivityDateFilterCriteria(new ActivityFieldDescriptor(ActivityField.EndDate), endDateStart, endDateEnd) };

			ActivityManager activityManager = actfwk.Activities;
            // The calendar window passed here always covers only the calendar day of endDateStart,
            // from midnight to the next midnight. For 14:30 on a day, that is 00:00 of that day to
            // 00:00 of the next.
            return activityManager.GetActivitiesForCalendar(activityFilterCriteria, activityAccessors, false, endDateStart.Date, endDateStart.Date.AddHours(24));
        }

        /// <summary>
        /// Finds the activity that the history entry cleared. It returns null when the history has
        /// no cleared-activity id.
        /// </summary>
        public Activity GetActivity(History history)
        {
            Activity activityArg = null;

            if (history.ActivityClearedId != Guid.Empty)
            {
                // Takes the first instance returned for that id, and indexing [0] throws if the
                // framework returns none.
                activityArg = (Activity)((ActivityManager)(actfwk.Activities)).GetActivityInstancesByActivityId(new Guid[] { history.ActivityClearedId })[0];
            }
            return activityArg;
        }

        #region ActivityContacts
        /// <summary>
        /// Returns the first contact in the framework's list for the activity, or null when the
        /// list is null or empty.
        /// </summary>
        public Contact GetFirstAcivityContact(IActivity a)
        {
            ContactList cs;
            Contact c = null;

            // null is passed for the second argument, the same as in GetAcivityContact.
            cs = (ContactList)((ActivityManager)(actfwk.Activities)).ActivityContactsAsContactList(a, null);
            if (cs != null && cs.Count > 0)
            {
                c = cs[0];
            }

            return c;
        }

        /// <summary>
        /// Returns the framework's list unchanged, so the result may be null or empty.
        /// </summary>
        public ContactList GetAcivityContact(IActivity a)
        {
            ContactList cs;

            cs = (ContactList)((ActivityManager)(actfwk.Activities)).ActivityContactsAsContactList(a, null);

            return cs;
        }


        /// <summary>
        /// Joins "FirstName LastName" for every contact on the activity, separated by ", ". An
        /// activity with no contacts gives an empty string.
        /// </summary>
        public string GetContactNames(IActivity activity)
        {
            StringBuilder contactsBuffer;
            string contactsString;

            contactsBuffer = new StringBuilder();

            // Get all the contacts associated with this activity
            System.Collections.IEnumerator enumerator = activity.ActivityContacts.GetEnumerator();

            // This local hides the ac field, so inside this method the ActLibrary instance is
            // reachable only as this.ac.
            ActivityContact ac;

            while (enumerator.MoveNext())
            {
                ac = (ActivityContact)enumerator.Current;

                // The separator is added before every name except the first, so "A B, C D" has no
                // trailing comma.
                if (contactsBuffer.Length > 0) // buffer has contacts because this activity has more than one
                {
                    contactsBuffer.Append(", ");
                }

                contactsBuffer.Append(ac.FirstName + " " + ac.LastName);
            }
            contactsString = contactsBuffer.ToString();

            return contactsString;
        }
        #endregion

        #endregion Activity_Getters

        #region Activity_setters
        /// <summary>
        /// Resolves the built-in Meeting type and calls the single-contact overload, which saves
        /// with no alarm and timeless set to false.
        /// </summary>
        public ActivityTemplate schedule_Meeting(Contact _C, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor)
        {
            ActivityType _Type = ((ActivityManager)(actfwk.Activities)).GetActivityType(StandardActivityType.Meeting);

            return schedule_Activity(_C, _Type, _StartDateTime, _DurationMinutes, _Regarding, _Details, _ScheduleFor);
        }

        /// <summary>
        /// Schedules one activity for every contact in the list. A duration of 0 makes it timeless,
        /// the alarm is always off, and colour and location are applied only when given. When an
        /// opportunity is passed it is linked after the first save.
        /// </summary>
        public ActivityTemplate schedule_Activity(ContactList _C, Opportunity opportunity, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes,
            string _Regarding, string _Details, User _ScheduleFor, Color? colour = null, string location = null)
        {

            // The end time is start plus _DurationMinutes. For example, 10:00 with 45 gives 10:45.
            // _ScheduleFor must be non-null for its ID to be read.
            ActivityTemplate Act = (ActivityTemplate)(actfwk.Activities.CreateActivity(_Type, _StartDateTime,
            _StartDateTime.AddMinutes(_DurationMinutes), _ScheduleFor.ID));

            foreach (Contact C in _C)
            {
                Act.ActivityContacts.Add(C);
            }

            Act.Regarding = _Regarding;
            Act.Details = _Details;

            // Timeless is derived from the duration here instead of being passed in.
            if (_DurationMinutes == 0)
            {
                Act.IsTimeless = true;
            }
            else
            {
                Act.IsTimeless = false;
            }

            Act.IsAlarmed = false;
            if (colour != null)
                Act.BannerColor = colour.Value;
            if (location != null)
                Act.Location = location;
            // Saves the activity, which the opportunity link below needs because it reloads the
            // activity by ActivityId.
            Act.Update();

            if (opportunity != null)
            {
                try
                {
                    // The saved activity is reloaded by its ActivityId, linked to the opportunity
                    // on the first instance returned, and saved again.
                    ActivityList addedActivity = actfwk.Activities.GetActivityInstancesByActivityId(new Guid[] { Act.ActivityId });
                    if (addedActivity != null && addedActivity.Count > 0)
                    {
                        addedActivity[0].SetOpportunities(actfwk.Opportunities.GetOpportunityAsOpportunityList(opportunity));
                        addedActivity[0].Update();
                    }
                }
                catch (Exception)
                {
                    // Allow failures quietly
                }
            }

            // Returned even if the opportunity link failed, because such exceptions are swallowed
            // above.
            return Act;
        }

        /// <summary>
        /// Shorthand for the list overload with no timeless flag, no alarm and zero lead minutes.
        /// </summary>
        public ActivityTemplate schedule_Activity(ContactList _C, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor)
        {
            return schedule_Activity(_C, _Type, _StartDateTime, _DurationMinutes, _Regarding, _Details, _ScheduleFor, false, false, 0);
        }

        /// <summary>
        /// Like the other list overload, but timeless and alarm come from the caller, and nothing
        /// links to an opportunity.
        /// </summary>
        public ActivityTemplate schedule_Activity(ContactList _C, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor,
            bool _isTimeless, bool _hasAlarm, int _AlarmLeadMinutes)
        {

            ActivityTemplate NewAct = (ActivityTemplate)((ActivityManager)actfwk.Activities).CreateActivity(_Type, _StartDateTime, _StartDateTime.AddMinutes(_DurationMinutes), _ScheduleFor.ID);

            foreach (Contact oC in _C)
            {
                NewAct.ActivityContacts.Add(oC);
            }

            NewAct.Regarding = _Regarding;
            NewAct.Details = _Details;

            NewAct.IsTimeless = _isTimeless;
            NewAct.IsAlarmed = _hasAlarm;

            // Lead minutes are only written when the alarm is on. Otherwise the created activity
            // keeps whatever value the framework set.
            if (_hasAlarm)
            {
                NewAct.LeadMinutes = _AlarmLeadMinutes;
            }

            // The save happens after all contacts and fields are set, so the stored activity
            // includes them.
            NewAct.Update();


            return NewAct;
        }

        /// <summary>
        /// Upsert by time: if the contact already has an open, uncleared activity of the same type
        /// starting at exactly _StartDateTime, that activity gets the external id and is returned.
        /// Otherwise a new one is built. Neither path calls Update, so the caller must save the
        /// result.
        /// </summary>
        public IActivity schedule_Activity(Contact _C, ActivityType _Type, DateTime _StartDateTime, DateTime _EndDateTime, string _Regarding, string _Details, User _ScheduleFor,
            bool _isTimeless, bool _hasAlarm, int _AlarmLeadMinutes, string _ExternalId)
        {
            // All three criteria must match: equal start time, IsCleared equal to 0, and the same
            // type id.
            ActivityList activityList = ((ActivityManager)ac.actfwk.Activities).GetActivitiesForContact(null, new IActivityFilterCriteria[] {
                new ActivityComparisonFilterCriteria(new ActivityFieldDescriptor(ActivityField.StartTime),ComparisonFilterCriteria.Operation.EqualTo,_StartDateTime),
                new ActivityComparisonFilterCriteria(new ActivityFieldDescriptor(ActivityField.IsCleared),ComparisonFilterCriteria.Operation.EqualTo,0),
                new ActivityComparisonFilterCriteria(new ActivityFieldDescriptor(ActivityField.ActivityType),ComparisonFilterCriteria.Operation.EqualTo,_Type.ActivityTypeId)
            }, _C, FirstInstanceRestriction.Open);

            if (activityList != null && activityList.Count > 0)
            {
                // Only the first match is tagged, even when several activities match.
                activityList[0].ExternalId = _ExternalId;
                return activityList[0];
            }

            // Unlike most overloads, this one takes an explicit end time rather than a duration.
            ActivityTemplate NewAct = (ActivityTemplate)actfwk.Activities.CreateActivity(_Type, _StartDateTime, _EndDateTime, _ScheduleFor.ID);

            NewAct.ActivityContacts.Add(_C);
            NewAct.Regarding = _Regarding;
            NewAct.Details = _Details;

            NewAct.IsTimeless = _isTimeless;
            NewAct.IsAlarmed = _hasAlarm;

            if (_hasAlarm)
            {
                NewAct.LeadMinutes = _AlarmLeadMinutes;
            }

            return NewAct;
        }


        /// <summary>
        /// Avoids a second open activity with the same Regarding and type for the contact. Every
        /// match is moved to the new start time and saved. Only when there are no matches is a new
        /// activity created and saved.
        /// </summary>
        public void schedule_Activity_NoDuplicate(Contact _C, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor)
        {
            ActivityList activityList = ((ActivityManager)(ac.actfwk.Activities)).GetActivitiesForContact(null,
                            new IActivityFilterCriteria[] {
                    new ActivityComparisonFilterCriteria(new ActivityFieldDescriptor(ActivityField.IsCleared),ComparisonFilterCriteria.Operation.EqualTo,0),
                    new ActivityComparisonFilterCriteria(new ActivityFieldDescriptor(ActivityField.Regarding),ComparisonFilterCriteria.Operation.EqualTo,_Regarding),
                    new ActivityComparisonFilterCriteria(new ActivityFieldDescriptor(ActivityField.ActivityType),ComparisonFilterCriteria.Operation.EqualTo, _Type.ActivityTypeId)
                }, _C, FirstInstanceRestriction.Open);

            if (activityList != null && activityList.Count > 0)
            {
                foreach (Activity act in activityList)
                {
                    // Only the start time changes on existing matches. Duration, details and the
                    // scheduled user are left as they were.
                    act.StartTime = _StartDateTime;
                    act.Update();
                }
            }
            else
            {
                // The new activity is not timeless, has no alarm, and is saved by the called
                // overload.
                schedule_Activity(_C, _Type, _StartDateTime, _DurationMinutes, _Regarding, _Details, _ScheduleFor, false, false, 0);
            }


        }

        /// <summary>
        /// Shorthand for the single-contact overload with no timeless flag and no alarm.
        /// </summary>
        public ActivityTemplate schedule_Activity(Contact _C, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor)
        {
            return schedule_Activity(_C, _Type, _StartDateTime, _DurationMinutes, _Regarding, _Details, _ScheduleFor, false, false, 0);
        }

        /// <summary>
        /// Single-contact version of the common create, set, save sequence, and it honours the
        /// caller's timeless flag.
        /// </summary>
        public ActivityTemplate schedule_Activity(Contact _C, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor,
            bool _isTimeless, bool _hasAlarm, int _AlarmLeadMinutes)
        {
            ActivityTemplate NewAct = (ActivityTemplate)(actfwk.Activities.CreateActivity(_Type, _StartDateTime, _StartDateTime.AddMinutes(_DurationMinutes), _ScheduleFor.ID));

            ((ActivityContactCollection)NewAct.ActivityContacts).Add(_C);

            NewAct.Regarding = _Regarding;
            NewAct.Details = _Details;

            NewAct.IsTimeless = _isTimeless;

            NewAct.IsAlarmed = _hasAlarm;

            if (_hasAlarm)
            {
                NewAct.LeadMinutes = _AlarmLeadMinutes;
            }

            NewAct.Update();

            return NewAct;
        }

        /// <summary>
        /// Links the activity to one company instead of to contacts, through a one-item company
        /// list, and always saves it as timeless.
        /// </summary>
        public ActivityTemplate schedule_Activity(Company _C, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor,            
            bool _isTimeless, bool _hasAlarm, int _AlarmLeadMinutes)
        {
            ActivityTemplate NewAct = (ActivityTemplate)(actfwk.Activities.CreateActivity(_Type, _StartDateTime, _StartDateTime.AddMinutes(_DurationMinutes), _ScheduleFor.ID));

            NewAct.SetCompanies(actfwk.Companies.GetCompanyAsCompanyList(_C));
            NewAct.Regarding = _Regarding;
            NewAct.Details = _Details;
            NewAct.IsTimeless = true;
            NewAct.IsAlarmed = _hasAlarm;
            if (_hasAlarm)
                NewAct.LeadMinutes = _AlarmLeadMinutes;

            NewAct.Update();
            return NewAct;
        }

        /// <summary>
        /// Links the activity to one opportunity. When _LinkToContacts is true it also adds every
        /// contact that the opportunity returns. It is always saved as timeless.
        /// </summary>
        public ActivityTemplate schedule_Activity(Opportunity _O, bool _LinkToContacts, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor,
            bool _isTimeless, bool _hasAlarm, int _AlarmLeadMinutes)
        {

            ActivityTemplate NewAct = (ActivityTemplate)(actfwk.Activities.CreateActivity(_Type, _StartDateTime, _StartDateTime.AddMinutes(_DurationMinutes), _ScheduleFor.ID));


            NewAct.SetOpportunities(actfwk.Opportunities.GetOpportunityAsOpportunityList(_O));


            ContactList cs;
            // The assignment inside the condition fetches the contacts only when linking is
            // requested, and skips the loop for a null or empty list.
            if (_LinkToContacts && (cs = (ContactList)_O.GetContacts(null)) != null && cs.Count > 0)
            {
                IEnumerator enumerator = cs.GetEnumerator();
                Contact C;

                while (enumerator.MoveNext())
                {
                    C = (Contact)enumerator.Current;

                    NewAct.ActivityContacts.Add(C);
                }
            }

            NewAct.Regarding = _Regarding;
            NewAct.Details = _Details;

            NewAct.IsTimeless = true;
            NewAct.IsAlarmed = _hasAlarm;

            if (_hasAlarm)
            {
                NewAct.LeadMinutes = _AlarmLeadMinutes;
            }


            NewAct.Update();
            return NewAct;
        }

        /// <summary>
        /// Same as the single-contact overload but also stores a location, and it is always saved
        /// as timeless.
        /// </summary>
        public ActivityTemplate schedule_Activity(Contact _C, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor,
            bool _isTimeless, bool _hasAlarm, int _AlarmLeadMinutes, string _Location)
        {
            ActivityTemplate NewAct = (ActivityTemplate)(actfwk.Activities.CreateActivity(_Type, _StartDateTime, _StartDateTime.AddMinutes(_DurationMinutes), _ScheduleFor.ID));

            NewAct.ActivityContacts.Add(_C);
            NewAct.Regarding = _Regarding;
            NewAct.Details = _Details;

            NewAct.IsTimeless = true;

            NewAct.IsAlarmed = _hasAlarm;

            if (_hasAlarm)
            {
                NewAct.LeadMinutes = _AlarmLeadMinutes;
            }

            // The location is set before Update, so it is saved with the activity.
            NewAct.Location = _Location;

            NewAct.Update();

            return NewAct;
        }

        /// <summary>
        /// Single contact with a priority and an optional banner colour. The colour is applied only
        /// when it has a value. The activity is always saved as timeless.
        /// </summary>
        public ActivityTemplate schedule_Activity(Contact _C, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor,
            bool _isTimeless, bool _hasAlarm, int _AlarmLeadMinutes,
            ActivityPriority _Priority, Color? colour)
        {
            ActivityTemplate NewAct = actfwk.Activities.CreateActivity(_Type, _StartDateTime, _StartDateTime.AddMinutes(_DurationMinutes), _ScheduleFor.ID);

            ((ActivityContactCollection)NewAct.ActivityContacts).Add(_C);

            NewAct.Regarding = _Regarding;
            NewAct.Details = _Details;
            NewAct.IsTimeless = true;
            NewAct.IsAlarmed = _hasAlarm;

            if (_hasAlarm) NewAct.LeadMinutes = _AlarmLeadMinutes;

            NewAct.Priority = _Priority;
            if (colour.HasValue) NewAct.BannerColor = colour.Value;

            NewAct.Update();

            return NewAct;
        }

        /// <summary>
        /// Single contact plus an optional opportunity list, which is skipped when null. The
        /// activity is always saved as timeless.
        /// </summary>
        public ActivityTemplate schedule_Activity(Contact _C, OpportunityList _Opportunities, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor,
            bool _isTimeless, bool _hasAlarm, int _AlarmLeadMinutes)
        {
            ActivityTemplate NewAct = (ActivityTemplate)(actfwk.Activities.CreateActivity(_Type, _StartDateTime, _StartDateTime.AddMinutes(_DurationMinutes), _ScheduleFor.ID));


            ((ActivityContactCollection)NewAct.ActivityContacts).Add(_C);


            NewAct.Regarding = _Regarding;
            NewAct.Details = _Details;

            NewAct.IsTimeless = true;
            NewAct.IsAlarmed = _hasAlarm;


            if (_Opportunities != null)
            {
                NewAct.SetOpportunities(_Opportunities);
            }

            if (_hasAlarm)
            {
                NewAct.LeadMinutes = _AlarmLeadMinutes;
            }


            NewAct.Update();
            return NewAct;
        }

        /// <summary>
        /// Links the activity to one group. It adds the given contacts or, when _Contacts is null,
        /// the scheduling user's own contact record. It is always saved as timeless.
        /// </summary>
        public ActivityTemplate schedule_Activity(Group _G, ContactList _Contacts, ActivityType _Type, DateTime _StartDateTime, int _DurationMinutes, string _Regarding, string _Details, User _ScheduleFor, bool _isTimeless,
            bool _hasAlarm, int _AlarmLeadMinutes)
        {
            ActivityTemplate NewAct;
            NewAct = (ActivityTemplate)actfwk.Activities.CreateActivity(_Type, _StartDateTime, _StartDateTime.AddMinutes(_DurationMinutes), _ScheduleFor.ID);
            NewAct.SetGroups(actfwk.Groups.GetGroupAsGroupList(_G));
            NewAct.Regarding = _Regarding;
            NewAct.Details = _Details;

            NewAct.IsTimeless = true;  // follows ACT's UI

            NewAct.IsAlarmed = _hasAlarm;

            if (_hasAlarm)
            {
                NewAct.LeadMinutes = _AlarmLeadMinutes;
            }

            if (_Contacts != null)
            {
                IEnumerator enumerator = _Contacts.GetEnumerator();
                Contact C;

                while (enumerator.MoveNext())
                {
                    C = (Contact)enumerator.Current;
                    NewAct.ActivityContacts.Add(C);
                }
            }
            else
            {
                // Used only when no contact list is passed, so a group activity still has one
                // attendee. An empty, non-null list adds nobody.
                NewAct.ActivityContacts.Add(_ScheduleFor.Contact);
            }

            NewAct.Update();

            return NewAct;
        }

        /// <summary>
        /// Linear search of the series templates by exact, case-sensitive name. It returns the
        /// first match, or null.
        /// </summary>
        public ActivitySeries get_ActivitySeries(string _SeriesName)
        {
            ActivitySeriesList SeriesList = (ActivitySeriesList)((ActivitySeriesManager)(actfwk.ActivitySeries)).GetActivitySeriesTemplates();

            ActivitySeries Series;
            IEnumerator enumerator = SeriesList.GetEnumerator();

            while (enumerator.MoveNext())
            {
                Series = (ActivitySeries)enumerator.Current;
                if ((string)(Series.Name) == _SeriesName)
                {
                    return Series;
                }
            }
            return null;
        }

        /// <summary>
        /// Schedules a named series for the given contacts. If the name does not exist or cannot be
        /// loaded, nothing happens. Each item gets a default organizer and the full contact list,
        /// then the series is scheduled from _AnchorDate.
        /// </summary>
        public void schedule_ActivitySeries(User _RecordManager, string _SeriesName, ContactList _Contacts, DateTime _AnchorDate)
        {
            ActivitySeries AS;

            if (((ActivitySeriesManager)(actfwk.ActivitySeries)).ActivitySeriesNameExists(_SeriesName) == true)
            {
                AS = get_ActivitySeries(_SeriesName);
                if (AS != null)
                {
                    for (int i = 0; i < ((ActivitySeriesItemList)(AS.Items)).Count; i++)
                    {
                        // Items that already have an organizer keep it. Only items without one get
                        // the record manager's delegation grantor.
                        if (((ActivitySeriesItem)(((ActivitySeriesItemList)(AS.Items))[i])).Organizer == null)
                        {
                            ((ActivitySeriesItem)(((ActivitySeriesItemList)(AS.Items))[i])).Organizer = ((CalendarDelegateManager)(actfwk.CalendarDelegates)).GetCalendarDelegateGrantorByAccessorId(((User)_RecordManager).ID);
                        }

                        ((ActivityContactCollection)(((ActivitySeriesItem)((ActivitySeriesItemList)(AS.Items))[i]).ActivityContacts)).Clear();

                        // Contacts are cleared first and then re-added, so each item ends up with
                        // exactly _Contacts and none left over from the template.
                        foreach (Contact C in _Contacts)
                        {
                            ((ActivityContactCollection)(((ActivitySeriesItem)((ActivitySeriesItemList)(AS.Items))[i]).ActivityContacts)).Add(C);
                        }

                    }

                    ((ActivitySeriesManager)(actfwk.ActivitySeries)).ScheduleActivitySeries(AS, _AnchorDate);
                }
            }
        }

        /// <summary>
        /// Same as the overload above, but when _SeriesID is non-empty it also stamps every item's
        /// Regarding with "SMSSERIESID=&lt;id&gt;~;", which clear_ActivitySeriesActivities later
        /// matches on.
        /// </summary>
        public void schedule_ActivitySeries(User _RecordManager, string _SeriesName, string _SeriesID, ContactList _Contacts, DateTime _AnchorDate)
        {
            ActivitySeries AS;

            if (((ActivitySeriesManager)(actfwk.ActivitySeries)).ActivitySeriesNameExists(_SeriesName) == false)
            {
                return;
            }
            AS = get_ActivitySeries(_SeriesName);
            if (AS == null)
            {
                return;
            }

            // Items are visited by index, and each one is changed in place on the loaded template
            // before the single ScheduleActivitySeries call below.
            int i = 0;
            while (i < AS.Items.Count)
            {
                // A null or empty series id leaves every Regarding untouched.
                if (!string.IsNullOrEmpty(_SeriesID))
                {
                    bool IDCheck = ((string)AS.Items[i].Regarding).StartsWith("SMSSERIESID=");
                    if (IDCheck)
                    {
                        // Replaces an existing tag, keeping the text after the first "~;". For
                        // example, "SMSSERIESID=7~;Call back" with id 9 becomes
                        // "SMSSERIESID=9~;Call back".
                        AS.Items[i].Regarding = string.Format("SMSSERIESID={0}~;{1}", _SeriesID, ((string)AS.Items[i].Regarding).Substring(((string)AS.Items[i].Regarding).IndexOf("~;", StringComparison.Ordinal) + 2));
                    }
                    else
                    {
                        // Untagged text gets the prefix added in front. For example, "Call back"
                        // with id 9 becomes "SMSSERIESID=9~;Call back".
                        AS.Items[i].Regarding = string.Format("SMSSERIESID={0}~;{1}", _SeriesID, AS.Items[i].Regarding);
                    }
                }

                // The organizer is filled in only when missing, so the record manager becomes the
                // organizer only for items without one.
                if (AS.Items[i].Organizer == null)
                {
                    AS.Items[i].Organizer = ((CalendarDelegateManager)(actfwk.CalendarDelegates)).GetCalendarDelegateGrantorByAccessorId(((User)_RecordManager).ID);
                }

                ((ActivityContactCollection)AS.Items[i].ActivityContacts).Clear();

                // _Contacts must be non-null here, because it is enumerated for every item.
                IEnumerator enumerator = _Contacts.GetEnumerator();
                Contact C;

                while (enumerator.MoveNext())
                {
                    C = (Contact)enumerator.Current;
                    (((ActivitySeriesItemList)AS.Items)[i].ActivityContacts).Add(C);
                }

                i = i + 1;
            }

            ((ActivitySeriesManager)(actfwk.ActivitySeries)).ScheduleActivitySeries(AS, _AnchorDate);
        }
        #endregion Activity_setters

        #region Activity_deleters
        /// <summary>
        /// Deletes the activity as the current user, acting as delegation grantor. Cleared
        /// activities are left untouched.
        /// </summary>
        public void delete_Activity(Activity ACTIVITY)
        {
            System.Boolean bActivityNotCleared;

            ActivityAccessor _aaCurrentAccessor = (ActivityAccessor)((CalendarDelegateManager)(actfwk.CalendarDelegates)).UserAsDelegationGrantor();

            bActivityNotCleared = !((Activity)ACTIVITY).IsCleared;

            if (bActivityNotCleared)
            {
                ((ActivityManager)(actfwk.Activities)).DeleteActivity((Activity)ACTIVITY, _aaCurrentAccessor, true);
            }
        }

        /// <summary>
        /// For each contact, deletes that contact's open activities whose applied series id equals
        /// _SeriesKey. Open activities from other series and all cleared activities stay.
        /// </summary>
        public void delete_ActivitySeries_OpenActivities(ContactList _Contacts, Guid _SeriesKey)
        {
            ActivityAccessor _aaCurrentAccessor = (ActivityAccessor)((CalendarDelegateManager)(actfwk.CalendarDelegates)).UserAsDelegationGrantor();

            // The query already filters out cleared activities, and the loop checks IsCleared
            // again before deleting.
            ActivityInFilterCriteria cfc = new ActivityInFilterCriteria(new ActivityFieldDescriptor(ActivityField.IsCleared), new bool[] { false });

            Act.Framework.Activities.ActivitySortCriteria sc = new ActivitySortCriteria(new ActivityFieldDescriptor(ActivityField.StartTime), System.ComponentModel.ListSortDirection.Ascending);

            System.Collections.IEnumerator enumerator = _Contacts.GetEnumerator();
            Contact c;

            while (enumerator.MoveNext())
            {
                c = (Contact)enumerator.Current;

                // FirstInstanceRestriction.All is passed, and results are sorted by start time.
                ActivityList activities = ((ActivityManager)actfwk.Activities).GetActivitiesForContact(sc, new IActivityFilterCriteria[] { cfc }, c, FirstInstanceRestriction.All);

                int activityListCount = activities.Count;
                System.Collections.IEnumerator enumerator2 = activities.GetEnumerator();
                Activity activity;
                while (enumerator2.MoveNext())
                {
                    activity = (Activity)enumerator2.Current;
                    if (activity.IsCleared == false)
                    {

                        // Matches on the series id stored on the activity, not on any Regarding
                        // text.
                        if (activity.ActivitySeriesAppliedId == _SeriesKey)
                        {
                            ((ActivityManager)(actfwk.Activities)).DeleteActivity((Activity)activity, _aaCurrentAccessor, true);

                        }
                    }
                }

            }
        }

        /// <summary>
        /// For each contact, deletes open activities tagged for series _SeriesID, along with open
        /// activities that carry only the older "SMSSERIES=" tag. Cleared activities are never
        /// deleted.
        /// </summary>
        public void clear_ActivitySeriesActivities(ContactList _Contacts, string _SeriesID)
        {
            ActivityAccessor _aaCurrentAccessor = (ActivityAccessor)((CalendarDelegateManager)(actfwk.CalendarDelegates)).UserAsDelegationGrantor();

            ActivityInFilterCriteria cfc = new ActivityInFilterCriteria(new ActivityFieldDescriptor(ActivityField.IsCleared), new bool[] { false });

            Act.Framework.Activities.ActivitySortCriteria sc = new ActivitySortCriteria(new ActivityFieldDescriptor(ActivityField.StartTime), System.ComponentModel.ListSortDirection.Ascending);

            IEnumerator enumerator = _Contacts.GetEnumerator();
            Contact c;

            while (enumerator.MoveNext())
            {
                c = (Contact)enumerator.Current;

                // Same open-activity query as delete_ActivitySeries_OpenActivities: IsCleared
                // false, sorted by start time, all instances.
                ActivityList activities = ((ActivityManager)actfwk.Activities).GetActivitiesForContact(sc, new IActivityFilterCriteria[] { cfc }, c, FirstInstanceRestriction.All);
                int activityListCount = activities.Count;
                System.Collections.IEnumerator enumerator2 = activities.GetEnumerator();
                Activity a;
                while (enumerator2.MoveNext())
                {
                    a = (Activity)enumerator2.Current;
                    bool bActivityNotCleared = a.IsCleared == false;
                    if (bActivityNotCleared)
                    {
                        string regarding = (string)a.Regarding;
                        // The tag match includes the "~;" delimiter, so id "1" builds
                        // "SMSSERIESID=1~;" and does not match "SMSSERIESID=12~;...". Text
                        // starting with "SMSSERIES=" matches whatever id is passed.
                        bool bCorrectSeries = (!regarding.StartsWith("SMSSERIESID=") && regarding.StartsWith("SMSSERIES=")) || regarding.StartsWith("SMSSERIESID=" + _SeriesID + "~;");
                        if (bCorrectSeries)
                        {
                            ((ActivityManager)(actfwk.Activities)).DeleteActivity((Activity)a, _aaCurrentAccessor, true);
                        }
                    }
                }
            }
        }

        #endregion Activity_deleters


    }

}
