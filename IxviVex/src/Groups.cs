/*
 * Wraps group records in the host framework's data layer, with field-name lookups, search helpers,
 * sort criteria and two generators that produce the next numeric id. Searches go through
 * actfwk.Lookups criteria and return framework GroupList results, or a List of Group where results
 * are merged or walked recursively. Field descriptors come from getFieldDescriptor and are cast to
 * GroupFieldDescriptor. The id generators read every matching group's field value rather than
 * trusting the sort order, because text sorts unreliably as numbers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Act.Framework;
using Act.Shared.Collections;
using Act.Framework.Lookups;
using Act.Framework.MutableEntities;
using Act.Framework.Contacts;
using Act.Framework.Groups;

namespace IxviVex
{
    public class Groups : MutableEntities
    {
        #region Constructors

        /// <summary>
        /// Passes RecordType.Group to the base class, so field descriptors resolved by the
        /// inherited getFieldDescriptor belong to group records.
        /// </summary>
        public Groups(ActLibrary actLibrary)
            : base(actLibrary, RecordType.Group)
        { }
        #endregion

        #region Field decriptors

        public GroupFieldDescriptor getGroupFieldDescriptor(string fieldName)
        {
            // A null descriptor casts to null, which callers such as lookupGroups treat as a
            // missing field. A descriptor of another type makes the cast throw
            // InvalidCastException.
            return (GroupFieldDescriptor)getFieldDescriptor(fieldName);
        }

        #region Group fields

        public GroupFieldDescriptor fdGroupName { get { return getGroupFieldDescriptor("TBL_GROUP.NAME"); } }
        #endregion

        #endregion

        #region Helpers

        /// <summary>
        /// Finds the next id above the largest numeric id at or above initialNumber, keeping the
        /// prefix. If no value qualifies, it returns initialNumber itself rather than initialNumber
        /// plus 1. Example: prefix "G", length 4, pad '0', start 1, existing "G0012" and "G0009":
        /// 12 gives "0013" and raises the floor to 13, then 9 is skipped, so the result is "G0013".
        /// PadLeft never shortens, so values longer than valueLength come back whole.
        /// </summary>
        public string nextId(GroupFieldDescriptor fd, string prefix, char padChar, int valueLength, int initialNumber)
        {
            string nextIdStr = initialNumber.ToString().PadLeft(valueLength, padChar);

            if (fd == null) throw new Exception($"Contact field '{fd?.DisplayName}' does not exist");

            // Get the ids list, highest first
            SortCriteria[] sortIdHighFirst = new SortCriteria[] { new SortCriteria(fd, System.ComponentModel.ListSortDirection.Descending) };
            // The ids are sorted highest first, but a text field sorts "9" above "10", so every value
            // that parses as a number is compared. With no prefix, every non-blank value is read;
            // otherwise only values beginning with the prefix are read.
            GroupList idsList = (prefix == string.Empty ? actfwk.Lookups.LookupGroupsReplace(ValueEnum.IsNotNull, OperatorEnum.NotBlank, fd). GetGroups(sortIdHighFirst)
                                                    : actfwk.Lookups.LookupGroupsReplace(prefix, OperatorEnum.BeginsWith, fd)
                                                        .GetGroups(sortIdHighFirst));

            if (idsList.Count > 0)
            {
                int idInt = initialNumber;
                foreach (Group c in idsList)
                {
                    string idStr = getField_String(c, fd, emptyValue: string.Empty);

                    // Removes the prefix before parsing, so "G0012" parses as 12. Leading pad
                    // characters such as '0' still parse.
                    if (prefix != string.Empty) idStr = idStr.Substring(prefix.Length);

                    if (int.TryParse(idStr, out idInt))
                    {
                        // Ids below initialNumber are passed over, so ids are never issued below the
                        // starting number; each larger id raises that floor.
                        if (idInt >= initialNumber)
                        {
                            nextIdStr = (idInt + 1).ToString().PadLeft(valueLength, padChar);
                            initialNumber = idInt + 1;
                        }
                    }
                }
            }
            // The prefix is added only at the end, so padding applies to the number alone.
            nextIdStr = prefix + nextIdStr;

            return nextIdStr;
        }// nextId

        /// <summary>
        /// Returns one more than the highest parseable value of the field across all groups, padded
        /// on the left. If no value parses, it returns defaultValue plus 1: default 0, padding 3
        /// and '0' give "001". Unlike the other overload, defaultValue is not a floor. Once any
        /// value parses, the first parsed value replaces it even if smaller, so default 100 with
        /// only "5" returns "006".
        /// </summary>
        public string nextId(string fieldName, int defaultValue, int paddingCount, char paddingCharacter)
        {
            // All groups are sorted descending by the field, but a text field sorts "9" above "10",
            // so every parseable value is compared and the highest kept.
            GroupList groups = actfwk.Groups.GetGroups(new SortCriteria[] { new SortCriteria(getFieldDescriptor(fieldName), System.ComponentModel.ListSortDirection.Descending) });
            int idInt = defaultValue;
            bool found = false;
            if (groups != null && groups.Count > 0)
            {
                foreach (Group g in groups)
                {
                    try
                    {
                        string idStr = getField_String(g, fieldName, null, "");
                        int parsedId;
                        // The found flag makes the first parsed value win over defaultValue; after
                        // that, only larger values replace it.
                        if (int.TryParse(idStr, out parsedId) && (!found || parsedId > idInt))
                        {
                            idInt = parsedId;
                            found = true;
                        }
                    }
                    catch { }
                }
            }
            int nextId = idInt + 1;
            return nextId.ToString().PadLeft(paddingCount, paddingCharacter);
        }
        #endregion

        #region Lookups

        #region Lookup by id


        /// <summary>
        /// Returns the first group the framework returns for the id, or null when none matches.
        /// </summary>
        public Group getGroupBy_Id(Guid groupId)
        {
            GroupList groups = actfwk.Groups.GetGroupsByID(null, new Guid[] { groupId });
            if (groups != null && groups.Count > 0)
                return groups[0];
            else
                return null;
        }

        public Group getGroupBy_Id(string idStr)
        {
            // new Guid throws FormatException for a malformed string and ArgumentNullException for
            // null, so this overload never returns null for bad input.
            return getGroupBy_Id(new Guid(idStr));
        }
        #endregion

        public Group getGroup(string groupName)
        {
            // Called with one argument, getGroup resolves to this overload rather than the one
            // with optional parameters, so it never creates a group.
            return getGroup(fdGroupName, groupName, OperatorEnum.IsExactly);
        }

        public Group getGroup(GroupFieldDescriptor fd, string fieldValue, OperatorEnum operater = OperatorEnum.IsExactly)
        {
            // No sort is requested, so when several groups match, the first one returned by the
            // framework wins.
            GroupList groups = actfwk.Lookups.LookupGroupsReplace(fieldValue, operater, fd).GetGroups(null);

            if (groups != null && groups.Count > 0)
                return groups[0];
            else
                return null;
        }

        /// <summary>
        /// Looks the name up exactly and, only when nothing matches and create is true, makes a new
        /// group. The name and any parent are set before Update is called.
        /// </summary>
        public Group getGroup(string groupName, bool create = false, Group parentGroup = null)
        {
            Group group = getGroup(fdGroupName, groupName, OperatorEnum.IsExactly);
            if (group == null && create)
            {
                group = actfwk.Groups.CreateGroup();
                group.Name = groupName;
                if (parentGroup != null) group.SetParent(parentGroup);
                group.Update();
            }
            return group;
        }

        public GroupList lookupGroups(string fieldName, object fieldValue, OperatorEnum operater = OperatorEnum.IsExactly, string sortByFieldName=null)
        {
            return lookupGroups(getGroupFieldDescriptor(fieldName), fieldValue, operater, sortByFieldName);
        }
        /// <summary>
        /// Builds a single criterion and sorts by group name ascending, or by sortByFieldName
        /// ascending when given. Returns null when the field descriptor is null.
        /// </summary>
        public GroupList lookupGroups(GroupFieldDescriptor fd, object fieldValue, OperatorEnum operater = OperatorEnum.IsExactly, string sortByFieldName = null)
        {
            if (fd != null)
            {
                CriteriaColumn criteriaCol = actfwk.Lookups.GetCriteriaColumn(fd);
                Criteria[] crits = new Criteria[] { new Criteria(LogicalOperator.And, 0, 0, criteriaCol, operater, fieldValue) };

                SortCriteria[] sortCrits = sortByFieldName == null ? SortBy_Name : new SortCriteria[] { new SortCriteria(getFieldDescriptor(sortByFieldName), System.ComponentModel.ListSortDirection.Ascending) };
                return actfwk.Lookups.LookupGroupsReplace(crits).GetGroups(sortCrits);
            }
            return null;
        }

        public GroupList lookupGroups_DateRange(string fieldName, DateTime? fromDate, DateTime? toDate, string sortByFieldName = null)
        {
            return lookupGroups_DateRange(getGroupFieldDescriptor(fieldName), fromDate, toDate, sortByFieldName);
        }
        /// <summary>
        /// Chooses criteria from which dates are present: only from gives greater-or-equal, only to
        /// gives less-or-equal, and both give a pair of bounds. If neither date is given, criteria
        /// stays null and the method returns null instead of listing every group.
        /// </summary>
        public GroupList lookupGroups_DateRange(GroupFieldDescriptor fd, DateTime? fromDate, DateTime? toDate, string sortByFieldName=null)
        {
            if (fd != null)
            {
                CriteriaColumn crtCol = actfwk.Lookups.GetCriteriaColumn(fd);
                Criteria[] criteria = null;
                if (fromDate.HasValue && !toDate.HasValue)
                    criteria = new Criteria[] { new Criteria(LogicalOperator.Or, 0, 0, crtCol, OperatorEnum.IsGreaterThanOrEqual, fromDate.Value.ToString("dd/MM/yyyy hh:mmtt")) };
                else if (!fromDate.HasValue && toDate.HasValue)
                    criteria = new Criteria[] { new Criteria(LogicalOperator.And, 0, 0, crtCol, OperatorEnum.IsLessThanOrEqual, toDate.Value.ToString("dd/MM/yyyy hh:mmtt")) };
                else if (fromDate.HasValue && toDate.HasValue)
                {
                    // When both dates are the same moment, only an exact match on fromDate is
                    // requested, and toDate is not used.
                    if (fromDate.Value == toDate.Value)
                        criteria = new Criteria[] { new Criteria(LogicalOperator.And, 0, 0, crtCol, OperatorEnum.IsExactly, fromDate.Value.ToString("dd/MM/yyyy hh:mmtt")) };
                    else
                        criteria = new Criteria[] { new Criteria(LogicalOperator.Or, 0, 0, crtCol, OperatorEnum.IsGreaterThanOrEqual, fromDate.Value.ToString("dd/MM/yyyy hh:mmtt")),
                                                new Criteria(LogicalOperator.And, 0, 0, crtCol, OperatorEnum.IsLessThanOrEqual, toDate.Value.ToString("dd/MM/yyyy hh:mmtt")) };
                }

                if (criteria != null)
                {
                    SortCriteria[] sortCrits = sortByFieldName== null ? SortBy_Name : new SortCriteria[] { new SortCriteria(getFieldDescriptor(sortByFieldName), System.ComponentModel.ListSortDirection.Ascending) };
                    return actfwk.Lookups.LookupGroupsReplace(criteria).GetGroups(sortCrits);
                }
            }
            return null;
        }
        public GroupList lookupGroups_CreatedAfter(DateTime createDate)
        {
            // Inclusive of createDate because the lower bound uses greater-or-equal; results are
            // sorted oldest first by the same field.
            return lookupGroups_DateRange("CREATE DATE", createDate, null, "CREATE DATE");
        }
        public GroupList lookupGroups_EditedAfter(DateTime editDate)
        {
            // Same pattern as lookupGroups_CreatedAfter, using the edit date field for both the
            // filter and the ascending sort.
            return lookupGroups_DateRange("Edit Date", editDate, null, "Edit Date");
        }
        #endregion

        public GroupList getContactsGroups(Contact c)
        {
            // Covers static membership only; getGroups also adds dynamic groups.
            return actfwk.Groups.GetGroupsByStaticContact(c, SortBy_Name);
        }
        /// <summary>
        /// Lists dynamic groups first in name order, then static groups not already present.
        /// Duplicates are detected with List.Contains, so they depend on Group's equality.
        /// </summary>
        public List<Group> getGroups(Contact c)
        {
            GroupList dynGroups = actfwk.Groups.GetContactDynamicGroupMembership(c, SortBy_Name);
            GroupList statGroups = actfwk.Groups.GetGroupsByStaticContact(c, SortBy_Name);

            List<Group> groups = new List<Group>();
            if(dynGroups!=null && dynGroups.Count>0)
            {
                foreach (Group g in dynGroups)
                    groups.Add(g);
            }
            if (statGroups != null && statGroups.Count > 0)
            {
                foreach (Group g in statGroups)
                    if(!groups.Contains(g)) groups.Add(g);
            }
            return groups;
        }

        #region Utilities

        /// <summary>
        /// Creates and saves a group without checking whether the name already exists, unlike
        /// getGroup with create set.
        /// </summary>
        public Group new_Group(string groupName)
        {
            Group contact = actfwk.Groups.CreateGroup();
            contact.Name = groupName;
            contact.Update();
            return contact;
        }


        /// <summary>
        /// Sort criteria by group name ascending
        /// </summary>
        public SortCriteria[] SortBy_Name
        {
            get
            {
                // Builds a new array on each access, so a caller may change it without affecting
                // later calls.
                return new SortCriteria[] { new SortCriteria(getFieldDescriptor("TBL_GROUP.NAME"), System.ComponentModel.ListSortDirection.Ascending) };
            }
        }


        /// <summary>
        /// Sort criteria by create date ascending
        /// </summary>
        public SortCriteria[] SortBy_CreateDate
        {
            get
            {
                return new SortCriteria[] { new SortCriteria(getFieldDescriptor("Create Date"), System.ComponentModel.ListSortDirection.Ascending) };
            }
        }



        /// <summary>
        /// Sorts by the named field, always ascending.
        /// </summary>
        public SortCriteria[] SortGroups_ByField(string _FieldName)
        {
            return new  SortCriteria[]
            { new SortCriteria(getFieldDescriptor(_FieldName), System.ComponentModel.ListSortDirection.Ascending) };
        }


        /// <summary>
        /// Walks the tree depth first with each parent before its children, and siblings in name
        /// order. Example: A with children B and D, where B has child C, gives A, B, C, D. The list
        /// always includes Parent itself.
        /// </summary>
        public List<Group> GetAllSubGroups(Group Parent)
        {
            List<Group> _groups = new List<Group>();
            _groups.Add(Parent);

            if (Parent.HasSubGroups)
            {
                foreach (Group subG in actfwk.Groups.GetSubGroups(Parent, SortBy_Name))
                    _groups.AddRange(GetAllSubGroups(subG));
            }

            return _groups;
        }
        #endregion
    }
}
