// Stand-in for GlacialComponents.Controls.GlacialList, a third-party multi-column list control: a ListView in
// details view, with items whose sub-item texts the caller sets by column index.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace GlacialComponents.Controls
{
    public enum GLControlStyles { Normal, SuperFlat, XP }
    public enum GLGridLines { gridNone, gridBoth }
    public enum GLGridLineStyles { gridNone, gridSolid }
    public enum GLGridTypes { gridNormal, gridOnExists }
    public enum SortTypes { None, InsertionSort }

    public class GlacialList : UserControl
    {
        private readonly ListView view = new ListView();
        private GLGridLines gridLines;

        public GlacialList()
        {
            view.View = View.Details;
            view.Dock = DockStyle.Fill;
            view.HideSelection = false;
            view.Click += (s, e) => OnClick(e);
            Controls.Add(view);
            Columns = new GLColumnCollection(view);
            Items = new GLItemCollection(this, view);
        }

        public GLColumnCollection Columns { get; }
        public GLItemCollection Items { get; }

        /// <summary>
        /// The properties without a body from here on are only kept. The plain ListView below never
        /// reads them, so alternating colours, grid colour and style, item height, hot tracking,
        /// sorting and the like change nothing in this stub. GlacialList paints itself and draws
        /// with them.
        /// </summary>
        public bool AllowColumnResize { get; set; }
        public bool AllowMultiselect { get { return view.MultiSelect; } set { view.MultiSelect = value; } }
        public Color AlternateBackground { get; set; }
        public bool AlternatingColors { get; set; }
        public bool AutoHeight { get; set; }
        public bool BackgroundStretchToFit { get; set; }
        public GLControlStyles ControlStyle { get; set; }
        public bool FullRowSelect { get { return view.FullRowSelect; } set { view.FullRowSelect = value; } }
        public Color GridColor { get; set; }
        public GLGridLines GridLines
        {
            get { return gridLines; }
            set { gridLines = value; view.GridLines = value != GLGridLines.gridNone; }
        }
        public GLGridLineStyles GridLineStyle { get; set; }
        public GLGridTypes GridTypes { get; set; }
        public int HeaderHeight { get; set; }
        public bool HeaderVisible
        {
            get { return view.HeaderStyle != ColumnHeaderStyle.None; }
            set { view.HeaderStyle = value ? ColumnHeaderStyle.Nonclickable : ColumnHeaderStyle.None; }
        }
        public bool HeaderWordWrap { get; set; }
        public bool HotColumnTracking { get; set; }
        public bool HotItemTracking { get; set; }
        public Color HotTrackingColor { get; set; }
        public bool HoverEvents { get; set; }
        public int HoverTime { get; set; }
        public ImageList ImageList { get { return view.SmallImageList; } set { view.SmallImageList = value; } }
        public int ItemHeight { get; set; }
        public bool ItemWordWrap { get; set; }
        public bool Selectable { get; set; }
        public Color SelectedTextColor { get; set; }
        public Color SelectionColor { get; set; }
        public bool ShowBorder
        {
            get { return view.BorderStyle != BorderStyle.None; }
            set { view.BorderStyle = value ? BorderStyle.FixedSingle : BorderStyle.None; }
        }
        public bool ShowFocusRect { get; set; }
        public SortTypes SortType { get; set; }
        public Color SuperFlatHeaderColor { get; set; }

        public override Color BackColor
        {
            get { return view.BackColor; }
            set { view.BackColor = value; base.BackColor = value; }
        }
    }

    public class GLColumnCollection
    {
        private readonly ListView view;
        internal GLColumnCollection(ListView view) { this.view = view; }
        public int Count { get { return view.Columns.Count; } }
        public void Add(string text, int width) { view.Columns.Add(text, width); }
    }

    public class GLItemCollection : IEnumerable
    {
        private readonly GlacialList owner;
        private readonly ListView view;
        private readonly List<GLItem> items = new List<GLItem>();

        internal GLItemCollection(GlacialList owner, ListView view)
        {
            this.owner = owner;
            this.view = view;
        }

        public int Count { get { return items.Count; } }
        public GLItem this[int index] { get { return items[index]; } }

        // Adds an item whose first column shows text.
        public GLItem Add(string text)
        {
            var item = new GLItem(owner, new ListViewItem(text));
            items.Add(item);
            view.Items.Add(item.ListItem);
            return item;
        }

        public void Remove(GLItem item)
        {
            if (items.Remove(item)) view.Items.Remove(item.ListItem);
        }

        public void Clear()
        {
            items.Clear();
            view.Items.Clear();
        }

        public int FindItemIndex(GLItem item)
        {
            return items.IndexOf(item);
        }

        public IEnumerator GetEnumerator()
        {
            return items.ToArray().GetEnumerator();
        }
    }

    public class GLItem
    {
        internal GLItem(GlacialList owner, ListViewItem listItem)
        {
            ListItem = listItem;
            SubItems = new GLSubItemCollection(listItem);
        }

        internal ListViewItem ListItem { get; }
        public GLSubItemCollection SubItems { get; }
        public object Tag { get; set; }
        public string Text { get { return ListItem.Text; } set { ListItem.Text = value; } }
    }

    public class GLSubItemCollection
    {
        private readonly ListViewItem listItem;
        internal GLSubItemCollection(ListViewItem listItem) { this.listItem = listItem; }

        // Column index of the list; columns past the item's last one are added empty.
        public GLSubItem this[int index]
        {
            get
            {
                while (listItem.SubItems.Count <= index) listItem.SubItems.Add("");
                return new GLSubItem(listItem.SubItems[index]);
            }
        }
    }

    public class GLSubItem
    {
        private readonly ListViewItem.ListViewSubItem subItem;
        internal GLSubItem(ListViewItem.ListViewSubItem subItem) { this.subItem = subItem; }
        public string Text { get { return subItem.Text; } set { subItem.Text = value; } }
    }
}
