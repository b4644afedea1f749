/*
 * Reads and creates Act! group records: finding groups by id, name, field value or date range,
 * computing the next free number for a numeric id field, creating groups and flattening a group's
 * subgroup tree. Field names are turned into descriptors through the inherited getFieldDescriptor,
 * and every query goes through the inherited actfwk handle. Lookups build Criteria on a
 * descriptor's criteria column, pass them to LookupGroupsReplace, then call GetGroups with a sort
 * array. Unless a sort field name is given, lists come back ordered by group name ascending.
 * Methods that create or re-parent a group call Update to save it.
 */
using System;
using System.Collections.Generic;

using Act.Shared.Collections;
using Act.Framework;
using Act.Framework.Groups;
using Act.Framework.MutableEntities;
using Act.Framework.Lookups;
using Act.Framework.Contacts;

using Act.UI.Core;
using Act.Shared.Windows.Forms;

namespace IxviVex
{
    /// <summary>
    /// The base class is told this instance handles group records, so inherited helpers such as
    /// getFieldDescriptor and getField_String resolve against group fields.
    /// </summary>
    public class Groups : MutableEntities
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public Groups(ActLibrary actLibrary)
            : base(actLibrary, RecordType.Group) { }

        /// <summary>
        /// The cast is explicit, so a descriptor of another type throws InvalidCastException rather
        /// than yielding null.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GroupFieldDescriptor getGroupFieldDescriptor(string fieldName)
        {
            return (GroupFieldDescriptor)getFieldDescriptor(fieldName);
        }

        public GroupFieldDescriptor fdGroupName { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return getGroupFieldDescriptor(FieldName.GroupName); } }

        /// <summary>
        /// Returns prefix plus a padded number one above the highest numeric suffix found, or
        /// initialNumber itself when nothing reaches it. With no prefix, every group holding data
        /// in the field is scanned. With prefix "G-", padding '0', length 4 and initialNumber 1,
        /// stored values "G-0007" and "G-0012" give "G-0013", and no matches give "G-0001".
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string nextId(GroupFieldDescriptor fd, string prefix, char padChar, int valueLength, int initialNumber)
        {
            string nextId = initialNumber.ToString().PadLeft(valueLength, padChar);

            if (fd == null)
                throw new Exception("The field descriptor " + fd.DisplayName + " is not allowable.");

            // Descending sort on the id field puts the highest value first, but a text field sorts
            // "9" above "10", so every parseable value is compared.
            SortCriteria[] srtby_Id = { new SortCriteria(fd, System.ComponentModel.ListSortDirection.Descending) };

            GroupList groups;

            // An empty prefix cannot be matched with Starts_With, so any non-empty value is
            // fetched instead.
            if (prefix == String.Empty)
                groups = actfwk.Lookups.LookupGroupsReplace(ValueEnum.Contains_Data, OperatorEnum.Contains_Data, fd).GetGroups(srtby_Id);
            else
                groups = actfwk.Lookups.LookupGroupsReplace(prefix, OperatorEnum.Starts_With, fd).GetGroups(srtby_Id);

            bool foundNewId = groups.Count > 0;

            if (foundNewId)
            {
                foreach (Group g in groups)
                {
                    string s = getField_String(g, fd);

                    // Every match starts with the prefix, so cutting its length leaves only the
                    // numeric part to parse.
                    if (prefix != "")
                        s = s.Substring(prefix.Length);

                    int i = 0;

                    if (int.TryParse(s, out i))
                    {
                        // A found number below initialNumber keeps the initial value, so
                        // initialNumber acts as a floor; each larger number raises it.
                        if (i >= initialNumber) { nextId = (i + 1).ToString().PadLeft(valueLength, padChar); initialNumber = i + 1; }
                    }
                }
            }

            // PadLeft never truncates, so numbers longer than valueLength keep all their digits.
            nextId = prefix + nextId;

            return nextId;
        }

        /// <summary>
        /// Scans all groups rather than a filtered lookup and returns the largest parsed value plus
        /// one, padded. Values "9", "10" and "abc" with padding 4 and '0' give "0011". When nothing
        /// parses the result is defaultValue + 1, unlike the other overload, which returns its
        /// initial number unchanged. No prefix is added.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string nextId(string fieldName, int defaultValue, int paddingCount, char paddingCharacter)
        {
            // Sorted descending, but a text field sorts "9" above "10", so every parseable value is
            // compared and the largest is the current maximum.
            GroupList foundGroups = actfwk.Groups.GetGroups(new SortCriteria[] { new SortCriteria(getFieldDescriptor(fieldName), System.ComponentModel.ListSortDirection.Descending) });
            int nextValue = defaultValue;
            bool found = false;

            if ((foundGroups != null) && (foundGroups.Count > 0))
            {
                foreach (Group g in foundGroups)
                {
                    try
                    {
                        string s = getField_String(g, fieldName);

                        // nextValue keeps defaultValue when no group parses.
                        int parsed;
                        if (int.TryParse(s, out parsed) && (!found || parsed > nextValue)) { nextValue = parsed; found = true; }
                    }
                    catch { }
                }
            }

            nextValue = nextValue + 1;

            string result = nextValue.ToString().PadLeft(paddingCount, paddingCharacter);

            return result;
        }

        /// <summary>
        /// Asks for a single id, so the result is the one matching group or null when none exists.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public Group getGroupBy_Id(Guid groupId)
        {
            GroupList groups = actfwk.Groups.GetGroupsByID(null, new Guid[] { groupId });
            if ((groups != null) && (groups.Count > 0))
                return groups[0];
            else return null;
        }

        /// <summary>
        /// new Guid throws on a null or badly formed string before any lookup runs.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public Group getGroupBy_Id(string idStr)
        {
            return getGroupBy_Id(new Guid(idStr));
        }

        /// <summary>
        /// A call with only a name binds to this overload rather than the one with optional
        /// parameters, so it never creates or saves.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public Group getGroup(string groupName)
        {
            return getGroup(fdGroupName, groupName, OperatorEnum.Equal_To);
        }

        /// <summary>
        /// When several groups share the value, whichever comes first in the unsorted list is
        /// returned; no match gives null.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public Group getGroup(GroupFieldDescriptor fd, string fieldValue, OperatorEnum operater = OperatorEnum.Equal_To)
        {
            Group myGroup;

            GroupList lst = actfwk.Lookups.LookupGroupsReplace(fieldValue, OperatorEnum.Equal_To, fd).GetGroups(null);

            if ((lst != null) && (lst.Count > 0))
                myGroup = lst[0];
            else
                myGroup = null;

            return myGroup;
        }

        /// <summary>
        /// Finds a group by exact name, creating it when missing and create is true. Any group
        /// returned, whether found or new, is saved, after being re-parented if parentGroup is
        /// given. When nothing is found and create is false, the result is null and nothing is
        /// saved.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public Group getGroup(string groupName, bool create = false, Group parentGroup = null)
        {
            Group tgt = getGroup(fdGroupName, groupName, OperatorEnum.Equal_To);

            if ((tgt == null) && create)
            {
                tgt = actfwk.Groups.CreateGroup();
                tgt.Name = groupName;
            }

            if (tgt != null)
            {
                if (parentGroup != null)
                    tgt.SetParent(parentGroup);

                tgt.Update();
            }

            return tgt;
        }

        /// <summary>
        /// An unknown field name becomes whatever descriptor getGroupFieldDescriptor yields, and a
        /// null descriptor makes the other overload return null.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GroupList lookupGroups(string fieldName, Object fieldValue, OperatorEnum operater = OperatorEnum.Equal_To, string sortByFieldName = null)
        {
            return lookupGroups(getGroupFieldDescriptor(fieldName), fieldValue, operater, sortByFieldName);
        }

        /// <summary>
        /// Builds one criterion comparing the field with fieldValue using the given operator; a
        /// null descriptor skips the query and returns null.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GroupList lookupGroups(GroupFieldDescriptor fd, Object fieldValue, OperatorEnum operater = OperatorEnum.Equal_To, string sortByFieldName = null)
        {
            GroupList lst = null;

            if (fd != null)
            {
                Criteria[] crit = {
                new Criteria(LogicalOperator.None, 0, 0, actfwk.Lookups.GetCriteriaColumn(fd), operater, fieldValue)
            };

                SortCriteria[] srtby;

                // A sort field name is always sorted ascending; there is no way to ask for
                // descending here.
                if (sortByFieldName == null)
                    srtby = this.SortBy_Name;
                else
                    srtby = new SortCriteria[] { new SortCriteria(
                getFieldDescriptor(sortByFieldName), System.ComponentModel.ListSortDirection.Ascending) };

                lst = actfwk.Lookups.LookupGroupsReplace(crit).GetGroups(srtby);
            }

            return lst;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GroupList lookupGroups_DateRange(string fieldName,
           System.DateTime? fromDate,
           System.DateTime? toDate,
           string sortByFieldName = null)
        {
            return lookupGroups_DateRange(getGroupFieldDescriptor(fieldName), fromDate, toDate, sortByFieldName);
        }

        /// <summary>
        /// Only the date part is compared, as each bound is formatted yyyy-MM-dd. From alone gives
        /// an on-or-after query and To alone an on-or-before query. Both on the same day give an
        /// equality test, and both on different days give an inclusive range. When neither is
        /// given, or the descriptor is null, the result is null and no query runs.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GroupList lookupGroups_DateRange(GroupFieldDescriptor fd,
           System.DateTime? fromDate,
           System.DateTime? toDate,
           string sortByFieldName = null)
        {
            if (fd != null)
            {
                CriteriaColumn cc = actfwk.Lookups.GetCriteriaColumn(fd);
                Criteria[] crit = null;

                if ((fromDate != null) && (!toDate.HasValue))
                    crit = new Criteria[]{
                   new Criteria(LogicalOperator.None, 0, 0,
                       cc, OperatorEnum.Date_Greater_Than_Equal, fromDate.Value.ToString("yyyy-MM-dd"))
                };
                else
                    if ((fromDate == null) && (toDate.HasValue))
                crit = new Criteria[]{
                   new Criteria(LogicalOperator.None, 0, 0,
                       cc, OperatorEnum.Date_Less_Than_Equal, toDate.Value.ToString("yyyy-MM-dd"))
                };
                else if ((fromDate != null) && (toDate != null))
                {
                    if (fromDate.Value.Date == toDate.Value.Date)
                        crit = new Criteria[]{
                   new Criteria(LogicalOperator.None, 0, 0,
                   cc, OperatorEnum.Equal_To, fromDate.Value.ToString("yyyy-MM-dd"))
                };
                    else
                        crit = new Criteria[]{
                new Criteria(LogicalOperator.And, 0, 0,
                    cc, OperatorEnum.Date_Greater_Than_Equal, fromDate.Value.ToString("yyyy-MM-dd")),
                new Criteria(LogicalOperator.None, 0, 0,
                    cc, OperatorEnum.Date_Less_Than_Equal, toDate.Value.ToString("yyyy-MM-dd"))
           };
                }


                if (crit != null)
                {
                    SortCriteria[] srtby;

                    if (sortByFieldName == null)
                        srtby = this.SortBy_Name;
                    else
                        srtby = new SortCriteria[] { new SortCriteria(
                   getFieldDescriptor(sortByFieldName), System.ComponentModel.ListSortDirection.Ascending) };

                    return actfwk.Lookups.LookupGroupsReplace(crit).GetGroups(srtby);
                }
            }

            return null;
        }

        /// <summary>
        /// The bound is inclusive, so groups created on that calendar day are included, and results
        /// are sorted by creation date ascending.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GroupList lookupGroups_CreatedAfter(System.DateTime createDate)
        {
            return lookupGroups_DateRange(FieldName.CreateDate, createDate, null, FieldName.CreateDate);
        }

        /// <summary>
        /// Like the created-date lookup, this includes the given day and sorts by edit date
        /// ascending.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GroupList lookupGroups_EditedAfter(System.DateTime editDate)
        {
            return lookupGroups_DateRange(FieldName.EditDate, editDate, null, FieldName.EditDate);
        }

        /// <summary>
        /// Only groups the contact is a static member of are returned, sorted by name.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GroupList getContactsGroups(Contact c)
        {
            return actfwk.Groups.GetGroupsByStaticContact(c, SortBy_Name);
        }

        /// <summary>
        /// Creates and saves a group without looking for an existing one, so an existing name is
        /// not checked for.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public Group new_Group(string groupName)
        {
            Group grp;

            grp = actfwk.Groups.CreateGroup();
            grp.Name = groupName;
            grp.Update();

            return grp;
        }

        /// <summary>
        /// A new array is built on each read, so callers may keep or change the result without
        /// affecting later reads.
        /// </summary>
        public SortCriteria[] SortBy_Name { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return new SortCriteria[] { new SortCriteria(getFieldDescriptor(FieldName.GroupName), System.ComponentModel.ListSortDirection.Ascending) }; } }

        public SortCriteria[] SortBy_CreateDate { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return new SortCriteria[] { new SortCriteria(getFieldDescriptor(FieldName.CreateDate), System.ComponentModel.ListSortDirection.Ascending) }; } }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public SortCriteria[] SortGroups_ByField(string _FieldName)
        {
            return new SortCriteria[] { new SortCriteria(getFieldDescriptor(_FieldName), System.ComponentModel.ListSortDirection.Ascending) };
        }


        /// <summary>
        /// Depth-first pre-order walk: the parent comes first, then each child's whole subtree in
        /// name order. For A with children B (holding D) and C, the list is A, B, D, C.
        /// HasSubGroups is checked first so leaf groups need no extra query.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public List<Group> GetAllSubGroups(Group Parent)
        {
            List<Group> Ownersubs = new List<Group>();
            Ownersubs.Add(Parent);

            if (Parent.HasSubGroups)
            {
                foreach (Group sub in actfwk.Groups.GetSubGroups(Parent, SortBy_Name))
                    Ownersubs.AddRange(GetAllSubGroups(sub));
            }

            return Ownersubs;
        }
    }
}
