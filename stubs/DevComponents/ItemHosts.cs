// Stand-in for DevComponents DotNetBar: item hosts. RibbonBar, Bar, ContextMenuBar, MetroTilePanel and RadialMenu are
// FlowLayoutPanels that show each item of their Items collection as a real child control (see Items.cs).
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>A flow panel whose child controls follow an item collection.</summary>
    public class ItemFlowPanel : FlowLayoutPanel
    {
        readonly SubItemsCollection _items;
        internal ItemFlowPanel(SubItemsCollection items) { _items = items; items.Changed += (s, e) => RebuildItems(); RebuildItems(); }
        protected ItemFlowPanel() : this(new SubItemsCollection()) { }
        internal SubItemsCollection ItemList => _items;
        internal void RebuildItems()
        {
            SuspendLayout();
            for (int i = Controls.Count - 1; i >= 0; i--) if (Controls[i].Tag is BaseItem) Controls.RemoveAt(i);
            foreach (var item in _items) { var c = item.HostControl; c.Tag = item; Controls.Add(c); }
            ResumeLayout();
        }
        /// <summary>Re-reads every item's properties into its control.</summary>
        public void RefreshItems() { foreach (var i in _items) i.Refresh(); RebuildItems(); }
    }

    public class RibbonBar : ItemFlowPanel
    {
        public RibbonBar() { Padding = new Padding(2); }
        public SubItemsCollection Items => ItemList;
        public event EventHandler ItemClick;
        protected override void OnControlAdded(ControlEventArgs e) { base.OnControlAdded(e); if (e.Control.Tag is BaseItem b) { b.Click -= Relay; b.Click += Relay; } }
        void Relay(object s, EventArgs e) => ItemClick?.Invoke(s, e);
        public string LicenseKey { get; set; }
        public bool AutoOverflowEnabled { get; set; }
        public bool BackgroundHoverEnabled { get; set; }
        public ElementStyle BackgroundMouseOverStyle { get; } = new ElementStyle();
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public bool ContainerControlProcessDialogKey { get; set; }
        public bool DragDropSupport { get; set; }
        public bool FadeEffect { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public ElementStyle TitleStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyleMouseOver { get; } = new ElementStyle();
        /// <summary>
        /// No title is drawn whatever this holds; the real RibbonBar shows its text as a title
        /// strip along its bottom edge when it is true.
        /// </summary>
        public bool TitleVisible { get; set; } = true;
    }

    public class Bar : ItemFlowPanel
    {
        public SubItemsCollection Items => ItemList;
    }

    /// <summary>Holds context-menu items; each shows as a control of the bar.</summary>
    public class ContextMenuBar : Bar { }

    public class RadialMenu : ItemFlowPanel
    {
        public SubItemsCollection Items => ItemList;
        public event EventHandler ItemClick;
        protected override void OnControlAdded(ControlEventArgs e) { base.OnControlAdded(e); if (e.Control.Tag is BaseItem b) { b.Click -= Relay; b.Click += Relay; } }
        void Relay(object s, EventArgs e) => ItemClick?.Invoke(s, e);
    }
}

namespace DevComponents.DotNetBar.Metro
{
    public class MetroTilePanel : ItemFlowPanel
    {
        public SubItemsCollection Items => ItemList;
    }
}
