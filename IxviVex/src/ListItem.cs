/*
 * Pairs a display name with an arbitrary value for list use, where equality, hashing, string form
 * and sorting all go by the name alone. Two items with equal names but different values therefore
 * count as equal.
 */
using System;
using System.Collections.Generic;

namespace IxviVex
{
  public class ListItem
  {
    public string _Name;

    public object _Value;

    public string Display
    {
      get
      {
        return _Name;
      }
    }
    public string Name
    {
      get
      {
        return _Name;
      }
    }
    public object Val
    {
      get
      {
        return _Value;
      }
    }
    public object Value
    {
      get
      {
        return _Value;
      }
    }

    public ListItem(string name, object val)
    {
      _Name = name;
      _Value = val;
    }

    public override string ToString()
    {
      return _Name;
    }

    /// <summary>
    /// A null name hashes to 0, which keeps hashing consistent with Equals treating two null names
    /// as equal.
    /// </summary>
    public override int GetHashCode()
    {
      return Display == null ? 0 : Display.GetHashCode();
    }

    public override bool Equals(object obj)
    {
      ListItem li = obj as ListItem;
      if (li == null)
      {
        return false;
      }

      return Display == li.Display;
    }
  }

  internal class sortListItems : IComparer<ListItem>
  {
    /// <summary>
    /// Compares names with the current culture's string comparison, and a null name on x throws.
    /// </summary>
    public int Compare(ListItem x, ListItem y)
    {
      return x.Display.CompareTo(y.Display);
    }
  }
}
