// Stand-in for the DevComponents.DotNetBar toolbar kit used by the Act! host, written from the plug-in's callers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;

namespace DevComponents.DotNetBar
{
    public enum eImagePosition { Left, Right, Top, Bottom }
    public enum eButtonStyle { Default, TextOnlyAlways, ImageAndText }

    /// <summary>A dock area of the host window; its Controls hold Bars.</summary>
    public class DockSite : System.Windows.Forms.Control { }

    /// <summary>
    /// This stub's Bar only holds its items and draws nothing, unlike the DotNetBar Bar, which lays
    /// out and paints them on screen.
    /// </summary>
    public class Bar : System.Windows.Forms.Control
    {
        public SubItemsCollection Items { get; } = new SubItemsCollection();
    }

    public class SubItemsCollection : IEnumerable
    {
        readonly List<BaseItem> items = new List<BaseItem>();
        public int Count => items.Count;
        public BaseItem this[int index] => items[index];
        public void Add(BaseItem item) => items.Add(item);
        public void RemoveAt(int index) => items.RemoveAt(index);
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class BaseItem
    {
        public BaseItem(string name, string text) { Name = name; Text = text; }
        public string Name { get; set; }
        public string Text { get; set; }
        public string Tooltip { get; set; }
        public bool Visible { get; set; } = true;
        public bool GlobalItem { get; set; }
        public SubItemsCollection SubItems { get; } = new SubItemsCollection();
        public event EventHandler Click;
        /// <summary>Clicks the item as the user would.</summary>
        public void RaiseClick() => Click?.Invoke(this, EventArgs.Empty);
    }

    public class ButtonItem : BaseItem
    {
        public ButtonItem(string name, string text) : base(name, text) { }
        public eImagePosition ImagePosition { get; set; }
        public Image Image { get; set; }
        public eButtonStyle ButtonStyle { get; set; }
    }
}
