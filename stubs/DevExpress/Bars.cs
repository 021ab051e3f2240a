// Stand-in for DevExpress.XtraBars (bar manager, menus, status bar) of the chromatography data
// system: the main menu becomes a MenuStrip, the status bar a StatusStrip, built from the bars'
// LinksPersistInfo when the manager's EndInit runs.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars
{
    public enum BarDockStyle { None, Left, Top, Right, Bottom, Standalone }
    public enum BarCanDockStyle { All, Bottom, Top, Left, Right, Floating }
    public enum BarItemVisibility { Always, Never, OnlyInCustomizing, OnlyInRuntime }
    public enum BarLinkUserDefines { None, Width }

    public class ItemClickEventArgs : EventArgs
    {
        public ItemClickEventArgs(BarItem item) { Item = item; }
        public BarItem Item { get; }
    }
    public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);

    public class ItemList<T> : List<T> { public void AddRange(T[] items) { base.AddRange(items); } }

    public class BarManager : Component, ISupportInitialize
    {
        public ItemList<Bar> Bars { get; } = new ItemList<Bar>();
        public List<BarDockControl> DockControls { get; } = new List<BarDockControl>();
        public ItemList<BarItem> Items { get; } = new ItemList<BarItem>();
        public ItemList<RepositoryItem> RepositoryItems { get; } = new ItemList<RepositoryItem>();
        public Control Form { get; set; }
        public Bar MainMenu { get; set; }
        public Bar StatusBar { get; set; }
        public int MaxItemId { get; set; }

        public void BeginInit() { }

        public void EndInit()
        {
            for (int i = 0; i < DockControls.Count; i++)
            {
                DockControls[i].Dock = i == 0 ? DockStyle.Top : i == 1 ? DockStyle.Bottom : i == 2 ? DockStyle.Left : DockStyle.Right;
                DockControls[i].Size = new Size(0, 0);
                DockControls[i].BringToFront();
            }
            if (MainMenu != null && DockControls.Count > 0)
            {
                var menu = new MenuStrip { Dock = DockStyle.Fill };
                foreach (LinkPersistInfo link in MainMenu.LinksPersistInfo) menu.Items.Add(link.Item.MakeToolItem(link, false));
                DockControls[0].Controls.Add(menu);
                DockControls[0].Height = menu.PreferredSize.Height;
            }
            if (StatusBar != null && DockControls.Count > 1)
            {
                var status = new StatusStrip { Dock = DockStyle.Fill, SizingGrip = false };
                foreach (LinkPersistInfo link in StatusBar.LinksPersistInfo) status.Items.Add(link.Item.MakeToolItem(link, false));
                DockControls[1].Controls.Add(status);
                DockControls[1].Height = status.PreferredSize.Height;
            }
        }
    }

    public class BarDockControl : Panel { }

    public class BarAppearance
    {
        public Font Font { get; set; }
        public BarAppearanceOptions Options { get; } = new BarAppearanceOptions();
    }
    public class BarAppearanceOptions { public bool UseFont { get; set; } }
    public class BarOptions
    {
        public bool MultiLine { get; set; }
        public bool UseWholeRow { get; set; }
        public bool AllowQuickCustomization { get; set; }
        public bool DrawDragBorder { get; set; }
    }

    /// <summary>
    /// In this stub, Appearance, the dock settings and OptionsBar are only stored and have no
    /// effect on what EndInit builds. In DevExpress they set the bar's font, placement and
    /// behaviour.
    /// </summary>
    public class Bar
    {
        public BarAppearance Appearance { get; } = new BarAppearance();
        public string BarName { get; set; }
        public int DockCol { get; set; }
        public int DockRow { get; set; }
        public BarDockStyle DockStyle { get; set; }
        public BarCanDockStyle CanDockStyle { get; set; }
        public BarOptions OptionsBar { get; } = new BarOptions();
        public ItemList<LinkPersistInfo> LinksPersistInfo { get; } = new ItemList<LinkPersistInfo>();
        public string Text { get; set; }
    }

    public class LinkPersistInfo
    {
        public LinkPersistInfo(BarItem item) { Item = item; }
        /// <summary>
        /// This stub keeps only item and width and drops the other arguments. DevExpress uses
        /// beginGroup to start a new group with a separator, and visible to show or hide the link.
        /// </summary>
        public LinkPersistInfo(BarLinkUserDefines userDefine, BarItem item, string keyTip, bool beginGroup, bool visible, bool mostRecentlyUsed, int width)
        {
            Item = item;
            Width = width;
        }
        public BarItem Item { get; }
        public int Width { get; }
    }

    public abstract class BarItem
    {
        private string caption = "";
        private BarItemVisibility visibility;
        protected internal ToolStripItem toolItem;

        public event ItemClickEventHandler ItemClick;
        public int Id { get; set; }
        public string Name { get; set; }
        public Font OwnFont { get; set; }
        public bool UseOwnFont { get; set; }

        public string Caption
        {
            get { return caption; }
            set { caption = value; if (toolItem != null && !(this is BarEditItem)) toolItem.Text = value; }
        }

        public BarItemVisibility Visibility
        {
            get { return visibility; }
            set { visibility = value; if (toolItem != null) toolItem.Visible = value != BarItemVisibility.Never; }
        }

        /// <summary>Raises ItemClick, as a click on the item does.</summary>
        public void PerformClick() { ItemClick?.Invoke(this, new ItemClickEventArgs(this)); }

        protected internal virtual ToolStripItem MakeToolItem(LinkPersistInfo link, bool inMenu)
        {
            var item = new ToolStripMenuItem(Caption);
            item.Click += (s, e) => PerformClick();
            return Track(item);
        }

        protected ToolStripItem Track(ToolStripItem item)
        {
            toolItem = item;
            item.Name = Name;
            item.Visible = visibility != BarItemVisibility.Never;
            return item;
        }
    }

    public class BarButtonItem : BarItem { }

    public class BarSubItem : BarItem
    {
        public ItemList<LinkPersistInfo> LinksPersistInfo { get; } = new ItemList<LinkPersistInfo>();

        protected internal override ToolStripItem MakeToolItem(LinkPersistInfo link, bool inMenu)
        {
            var item = new ToolStripMenuItem(Caption);
            foreach (LinkPersistInfo child in LinksPersistInfo) item.DropDownItems.Add(child.Item.MakeToolItem(child, true));
            return Track(item);
        }
    }

    public class BarStaticItem : BarItem
    {
        public StringAlignment TextAlignment { get; set; }

        protected internal override ToolStripItem MakeToolItem(LinkPersistInfo link, bool inMenu)
        {
            return Track(new ToolStripLabel(Caption));
        }
    }

    public class BarEditItem : BarItem
    {
        private object editValue;
        public event EventHandler EditValueChanged;
        public RepositoryItem Edit { get; set; }

        public object EditValue
        {
            get { return editValue; }
            set
            {
                if (Equals(editValue, value)) return;
                editValue = value;
                if (toolItem is ToolStripProgressBar bar) bar.Value = Math.Max(bar.Minimum, Math.Min(bar.Maximum, Convert.ToInt32(value ?? 0)));
                if (toolItem is ToolStripComboBox combo && combo.Text != Convert.ToString(value)) combo.Text = Convert.ToString(value);
                EditValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        protected internal override ToolStripItem MakeToolItem(LinkPersistInfo link, bool inMenu)
        {
            if (Edit is RepositoryItemProgressBar)
                return Track(new ToolStripProgressBar { Width = link.Width > 0 ? link.Width : 100 });
            var combo = new ToolStripComboBox { Width = link.Width > 0 ? link.Width : 120 };
            combo.DropDown += (s, e) =>
            {
                combo.Items.Clear();
                if (Edit is RepositoryItemComboBox items) foreach (object o in items.Items) combo.Items.Add(o);
            };
            combo.SelectedIndexChanged += (s, e) => { if (combo.SelectedItem != null) EditValue = combo.SelectedItem; };
            combo.KeyDown += (s, e) => { if (e.KeyCode == Keys.Enter) EditValue = combo.Text; };
            return Track(combo);
        }
    }
}

namespace DevExpress.XtraBars.Docking
{
    public class DockPanel : System.Windows.Forms.Panel { }
}
