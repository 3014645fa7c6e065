// Stand-in for DevComponents DotNetBar: tab controls. TabControl, SuperTabControl and RibbonControl are panels with a
// strip of real tab buttons on top; each tab item is attached to a panel (TabControlPanel, SuperTabControlPanel,
// RibbonPanel) that fills the rest and is shown while its tab is selected.
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>Tab items of a tab host; changes rebuild the strip.</summary>
    public class TabsCollection<T> : Collection<T> where T : BaseItem
    {
        internal event EventHandler Changed;
        protected override void InsertItem(int index, T item) { base.InsertItem(index, item); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void SetItem(int index, T item) { base.SetItem(index, item); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void ClearItems() { base.ClearItems(); Changed?.Invoke(this, EventArgs.Empty); }
    }

    /// <summary>Common part: a tab item attached to a panel, shown as a button in its host's strip.</summary>
    public abstract class TabItemBase : BaseItem
    {
        Control _attached;
        internal TabHost Host;
        public Control AttachedControl { get => _attached; set { _attached = value; Host?.LinkPanels(); } }
        protected override Control CreateHostControl()
        {
            var b = new RadioButton { Appearance = Appearance.Button, AutoSize = true, AutoCheck = false };
            b.Click += (s, e) => PerformClick();
            return b;
        }
        protected override void ApplyToControl(Control c) { base.ApplyToControl(c); ((RadioButton)c).Checked = Host != null && Host.Selected == this; }
        /// <summary>Hiding the selected tab selects the first visible one.</summary>
        public new bool Visible { get => base.Visible; set { base.Visible = value; if (!value && Host?.Selected == this) Host.LinkPanels(); } }
        /// <summary>A user click on the tab: selects it, then raises Click.</summary>
        public override void PerformClick() { if (!Enabled) return; Select(); OnClick(); }
        public void Select() => Host?.SelectItem(this);
    }

    /// <summary>Panel with a tab strip on top and attached panels filling the rest.</summary>
    public abstract class TabHost : Panel
    {
        /// <summary>
        /// The strip always sits at the top, and this stub offers no way to put tabs on another
        /// side, unlike the TabAlignment of DotNetBar's TabControl.
        /// </summary>
        readonly FlowLayoutPanel _strip = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true, WrapContents = true };
        internal TabItemBase Selected;
        protected TabHost() { Controls.Add(_strip); }
        protected override void OnCreateControl() { base.OnCreateControl(); LinkPanels(); }
        internal abstract Collection<TabItemBase> AllTabs { get; }
        protected void TabsChanged()
        {
            _strip.SuspendLayout();
            _strip.Controls.Clear();
            foreach (var t in AllTabs) { t.Host = this; var c = t.HostControl; c.Tag = t; _strip.Controls.Add(c); }
            _strip.ResumeLayout();
            LinkPanels();
        }
        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            if (e.Control == _strip) return;
            e.Control.Dock = DockStyle.Fill;
            _strip.SendToBack();
            LinkPanels();
        }
        /// <summary>Finds a tab's panel from either direction of the link.</summary>
        internal Control PanelOf(TabItemBase t)
        {
            if (t.AttachedControl != null) return t.AttachedControl;
            foreach (Control c in Controls) if (c is ITabPanel p && p.Item == t) return c;
            return null;
        }
        internal void LinkPanels()
        {
            if (Selected == null || !AllTabs.Contains(Selected) || !Selected.Visible)
            {
                Selected = null;
                foreach (var t in AllTabs) if (t.Visible) { Selected = t; break; }
            }
            var shown = Selected == null ? null : PanelOf(Selected);
            foreach (Control c in Controls) if (c != _strip) c.Visible = c == shown;
            foreach (var t in AllTabs) t.Refresh();
        }
        internal void SelectItem(TabItemBase t)
        {
            if (t == Selected) return;
            Selected = t;
            LinkPanels();
        }
    }
    internal interface ITabPanel { BaseItem Item { get; } }

    public class TabItem : TabItemBase
    {
        Color _back, _back2;
        eTabItemColor _predefined;
        public Color BackColor { get => _back; set { _back = value; UpdateControl(); } }
        public Color BackColor2 { get => _back2; set { _back2 = value; UpdateControl(); } }
        /// <summary>
        /// BackColor2 and the gradient angle are only stored; the tab button gets BackColor as a
        /// flat colour, where DotNetBar paints a gradient from BackColor to BackColor2.
        /// </summary>
        public int BackColorGradientAngle { get; set; } = 90;
        /// <summary>A named colour scheme: sets BackColor (light) and BackColor2 (the colour itself).</summary>
        public eTabItemColor PredefinedColor
        {
            get => _predefined;
            set { _predefined = value; var c = value == eTabItemColor.Default ? SystemColors.Control : Color.FromName(value.ToString()); _back2 = c; BackColor = ControlPaint.LightLight(c); }
        }
        protected override void ApplyToControl(Control c) { base.ApplyToControl(c); if (!_back.IsEmpty) c.BackColor = _back; }
    }

    public class TabControlPanel : Panel, ITabPanel
    {
        TabItem _item;
        public TabItem TabItem { get => _item; set { _item = value; (Parent as TabHost)?.LinkPanels(); } }
        BaseItem ITabPanel.Item => TabItem;
    }

    public class TabControl : TabHost
    {
        readonly Collection<TabItemBase> _all = new Collection<TabItemBase>();
        public TabControl() { Tabs.Changed += (s, e) => { _all.Clear(); foreach (var t in Tabs) _all.Add(t); TabsChanged(); }; }
        internal override Collection<TabItemBase> AllTabs => _all;
        public TabsCollection<TabItem> Tabs { get; } = new TabsCollection<TabItem>();
        public TabItem SelectedTab { get => Selected as TabItem; set { if (value != null) SelectItem(value); } }
        /// <summary>
        /// This is stored only; DotNetBar draws the strip in the chosen style, while this stub
        /// always shows the same buttons.
        /// </summary>
        public eTabStripStyle Style { get; set; }
    }

    public class SuperTabItem : TabItemBase { }

    public class SuperTabControlPanel : Panel, ITabPanel
    {
        SuperTabItem _item;
        public SuperTabItem TabItem { get => _item; set { _item = value; (Parent as TabHost)?.LinkPanels(); } }
        BaseItem ITabPanel.Item => TabItem;
    }

    public class SuperTabControl : TabHost
    {
        readonly Collection<TabItemBase> _all = new Collection<TabItemBase>();
        public SuperTabControl() { Tabs.Changed += (s, e) => { _all.Clear(); foreach (var t in Tabs) if (t is TabItemBase tb) _all.Add(tb); TabsChanged(); }; }
        internal override Collection<TabItemBase> AllTabs => _all;
        public SubItemsCollection Tabs { get; } = new SubItemsCollection();
        public SuperTabItem SelectedTab { get => Selected as SuperTabItem; set { if (value != null) SelectItem(value); } }
    }

    /// <summary>A ribbon tab; its Panel (a RibbonPanel) shows while it is selected.</summary>
    public class RibbonTabItem : TabItemBase
    {
        public RibbonPanel Panel { get => AttachedControl as RibbonPanel; set => AttachedControl = value; }
    }

    public class RibbonPanel : Panel { }

    public class RibbonControl : TabHost
    {
        readonly Collection<TabItemBase> _all = new Collection<TabItemBase>();
        public RibbonControl() { Items.Changed += (s, e) => { _all.Clear(); foreach (var t in Items) if (t is TabItemBase tb) _all.Add(tb); TabsChanged(); }; }
        internal override Collection<TabItemBase> AllTabs => _all;
        public SubItemsCollection Items { get; } = new SubItemsCollection();
        public RibbonTabItem SelectedRibbonTabItem { get => Selected as RibbonTabItem; set { if (value != null) SelectItem(value); } }
    }
}
