// Stand-in for the Act! SDK (Act.Shared.*), written from the plug-in's callers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace Act.Shared
{
    /// <summary>
    /// Empty anchor classes keep namespaces present; DataList&lt;T&gt; copies its items into a list
    /// on construction, and Base64.Encode treats null as empty text before encoding its UTF-8
    /// bytes.
    /// </summary>
    internal static class NamespaceAnchor { }
}

namespace Act.Shared.Extensions
{
    internal static class NamespaceAnchor { }
}

namespace Act.Trace
{
    internal static class NamespaceAnchor { }
}

namespace Act.Shared.Collections
{
    /// <summary>Orders a list by one field.</summary>
    public class SortCriteria
    {
        public SortCriteria(PropertyDescriptor descriptor, ListSortDirection direction) { Descriptor = descriptor; Direction = direction; }
        public PropertyDescriptor Descriptor { get; }
        public ListSortDirection Direction { get; }
    }

    public interface IData { }

    public abstract class DataList : IEnumerable
    {
        public abstract IEnumerator GetEnumerator();
    }

    public class DataList<T> : DataList, IEnumerable<T>
    {
        internal readonly List<T> Items;
        internal DataList(IEnumerable<T> items) { Items = items.ToList(); }
        public int Count => Items.Count;
        public T this[int index] => Items[index];
        public override IEnumerator GetEnumerator() => Items.GetEnumerator();
        IEnumerator<T> IEnumerable<T>.GetEnumerator() => Items.GetEnumerator();
    }
}

namespace Act.Shared.Licensing
{
    public enum ProductTier { Standard, Premium, PremiumCloud, Pro }
}

namespace Act.Shared.Encoding
{
    public static class Base64
    {
        public static string Encode(string text) => Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(text ?? ""));
    }
}

namespace Act.Shared.Windows.Forms
{
    public class CheckedComboBox : System.Windows.Forms.ComboBox
    {
        public List<object> CheckedItems { get; } = new List<object>();
        public event EventHandler ComboBoxClosed;
    }
}
