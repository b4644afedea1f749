/*
 * Orders ContactFieldDescriptor objects alphabetically by DisplayName, using culture-sensitive
 * string comparison, with null descriptors sorted before non-null ones.
 */
using System;
using System.Collections.Generic;
using Act.Framework.Contacts;

namespace IxviVex
{
    class cfdSorter : IComparer<ContactFieldDescriptor>
    {
        public int Compare(ContactFieldDescriptor x, ContactFieldDescriptor y)
        {
            // The same reference, or two nulls, compares as equal. A single null sorts first, for
            // example (null, d) gives -1 and (d, null) gives 1.
            if (x == y)
            {
                return 0;
            }
            else
            {
                if (x == null && y != null)
                {
                    return -1;
                }
                else
                {
                    if (x != null && y == null)
                    {
                        return 1;
                    }
                    else
                    {
                        return x.DisplayName.CompareTo(y.DisplayName);
                    }
                }
            }

        }
    }
}
