/*
 * Sorts DBFieldDescriptor objects by DisplayName through the non-generic IComparer interface, with
 * null entries first. Compare is implemented explicitly, so it can only be called through an
 * IComparer reference, such as one passed to a non-generic sort.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Act.Framework;
using Act.Framework.ComponentModel;

namespace IxviVex
{
    class fdSorter : IComparer
    {

        #region IComparer Members

        int IComparer.Compare(object x, object y)
        {
            // The same reference or two nulls returns 0. Otherwise a lone null sorts before any
            // object.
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
                        // Both arguments must be DBFieldDescriptor instances. Any other type makes
                        // the cast throw InvalidCastException.
                        DBFieldDescriptor fd1 = x != null ? (DBFieldDescriptor)x : null;
                        DBFieldDescriptor fd2 = y != null ? (DBFieldDescriptor)y : null;
                        return fd1.DisplayName.CompareTo(fd2.DisplayName);
                    }
                }
            }
        }

        #endregion
    }
}
