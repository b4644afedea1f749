using System.Collections.Generic;
using Act.Framework.PickLists;

namespace IxviVex
{
    /// <summary>
    /// Wraps the framework's pick lists by name, using the framework instance taken from the
    /// library at construction.
    /// </summary>
    public class PickLists
    {
        ActLibrary ac;
        Act.Framework.ActFramework actfwk;

        public PickLists(ActLibrary actLibrary)
        {
            ac = actLibrary;
            actfwk = ac.actfwk;
        }

        public PickList getPickList(string pickListName, bool createIfMissing)
        {
            return getPickList(pickListName, createIfMissing, null, null, PickListType.String);
        }

        /// <summary>
        /// Returns the named pick list, or null when it does not exist and createIfMissing is false.
        /// A new list is created with the description, type and items given.
        /// </summary>
        public PickList getPickList(string pickListName, bool createIfMissing, string pickListDescription, List<PickListItem> pickListItems, PickListType pickListType)
        {
            PickList pickList = actfwk.PickLists.GetPickList(pickListName);
            if (pickList == null && createIfMissing)
                pickList = actfwk.PickLists.CreatePickList(pickListName, pickListDescription, pickListType,
                    pickListItems == null ? new PickListItem[0] : pickListItems.ToArray());
            return pickList;
        }
    }
}
