// Stand-in for DevComponents DotNetBar: the items (BaseItem and its kinds). Items are Components, not Controls;
// an item host (RibbonBar, Bar, MetroTilePanel, ItemContainer, a ButtonItem's drop-down) shows each item as a real
// WinForms control (Button, Label, CheckBox, ComboBox, nested FlowLayoutPanel) whose user click raises the item's Click.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>Items of an item host; changes rebuild the host's child controls.</summary>
    public class SubItemsCollection : Collection<BaseItem>
    {
        internal event EventHandler Changed;
        public void AddRange(BaseItem[] items) { foreach (var i in items) Add(i); }
        public bool Contains(string name) { foreach (var i in this) if (i.Name == name) return true; return false; }
        protected override void InsertItem(int index, BaseItem item) { base.InsertItem(index, item); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void SetItem(int index, BaseItem item) { base.SetItem(index, item); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Changed?.Invoke(this, EventArgs.Empty); }
        protected override void ClearItems() { base.ClearItems(); Changed?.Invoke(this, EventArgs.Empty); }
    }

    [ToolboxItem(false)]
    public class BaseItem : Component
    {
        string _text = "", _tooltip = "", _name = "";
        bool _visible = true, _enabled = true;
        Control _control;
        public string Name { get => _name; set { _name = value ?? ""; UpdateControl(); } }
        public object Tag { get; set; }
        public SubItemsCollection SubItems { get; } = new SubItemsCollection();
        public event EventHandler Click;
        public virtual string Text { get => _text; set { _text = value ?? ""; UpdateControl(); } }
        public string Tooltip { get => _tooltip; set { _tooltip = value ?? ""; UpdateControl(); } }
        public bool Visible { get => _visible; set { _visible = value; UpdateControl(); } }
        public bool Enabled { get => _enabled; set { _enabled = value; UpdateControl(); } }
        /// <summary>
        /// Style is only stored here and changes nothing on screen, whereas in DotNetBar it picks
        /// the look the item is drawn with.
        /// </summary>
        public eDotNetBarStyle Style { get; set; }

        /// <summary>A user click on the item: what its control's click does.</summary>
        public virtual void PerformClick() { if (_enabled) OnClick(); }
        protected virtual void OnClick() => Click?.Invoke(this, EventArgs.Empty);
        public virtual void Refresh() => UpdateControl();

        /// <summary>The control that shows this item in its host (made once).</summary>
        internal Control HostControl
        {
            get
            {
                if (_control == null || _control.IsDisposed)
                {
                    _control = CreateHostControl();
                    UpdateControl();
                }
                return _control;
            }
        }
        internal bool HasHostControl => _control != null && !_control.IsDisposed;
        protected virtual Control CreateHostControl()
        {
            var b = new Button { AutoSize = true, UseVisualStyleBackColor = true };
            b.Click += (s, e) => PerformClick();
            return b;
        }
        protected void UpdateControl()
        {
            if (!HasHostControl) return;
            _control.Name = Name;
            _control.Visible = _visible;
            _control.Enabled = _enabled;
            Tips.Set(_control, _tooltip);
            ApplyToControl(_control);
        }
        protected virtual void ApplyToControl(Control c) { c.Text = Tips.Plain(_text); }
    }

    /// <summary>Shared tooltip of items and buttons; plain text of DotNetBar's text markup.</summary>
    internal static class Tips
    {
        static readonly ToolTip Tip = new ToolTip();
        internal static void Set(Control c, string text) { if (!string.IsNullOrEmpty(text) || Tip.GetToolTip(c).Length > 0) Tip.SetToolTip(c, text); }
        /// <summary>
        /// Markup becomes plain text: each &lt;br&gt; tag becomes a line break and every other tag
        /// is dropped. For example, "&lt;b&gt;Save&lt;/b&gt;&lt;br&gt;all" shows as Save and all on
        /// two lines, where DotNetBar draws the markup formatted.
        /// </summary>
        internal static string Plain(string text) => text.IndexOf('<') < 0 ? text :
            System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(text, "<br ?/?>", Environment.NewLine, System.Text.RegularExpressions.RegexOptions.IgnoreCase), "<[^>]*>", "");
    }

    public class ButtonItem : BaseItem
    {
        Image _image;
        Color _foreColor = Color.Empty;
        Form _dropDown;
        public ButtonItem() { }
        public ButtonItem(string name, string text) { Name = name; Text = text; }
        public eButtonStyle ButtonStyle { get; set; }
        public Image Image { get => _image; set { _image = value; UpdateControl(); } }
        eImagePosition _imagePosition;
        public eImagePosition ImagePosition { get => _imagePosition; set { _imagePosition = value; UpdateControl(); } }
        public bool RibbonWordWrap { get; set; } = true;
        public Color ForeColor { get => _foreColor; set { _foreColor = value; UpdateControl(); } }
        /// <summary>
        /// Symbol, SymbolSet, SymbolColor and SymbolSize are only stored; DotNetBar draws the
        /// symbol as the item's icon, while this stub shows only Image.
        /// </summary>
        public string Symbol { get; set; } = "";
        public eSymbolSet SymbolSet { get; set; }
        public Color SymbolColor { get; set; }
        public float SymbolSize { get; set; }
        public override void PerformClick()
        {
            if (!Enabled) return;
            if (SubItems.Count > 0 && HasHostControl && HostControl.IsHandleCreated) ShowDropDown();
            OnClick();
        }
        /// <summary>Shows the sub-items' controls in a borderless window under the button.</summary>
        void ShowDropDown()
        {
            if (_dropDown == null || _dropDown.IsDisposed)
            {
                var panel = new ItemFlowPanel(SubItems) { FlowDirection = FlowDirection.TopDown, AutoSize = true, WrapContents = false };
                _dropDown = new Form { FormBorderStyle = FormBorderStyle.None, ShowInTaskbar = false, StartPosition = FormStartPosition.Manual };
                _dropDown.Controls.Add(panel);
                _dropDown.Deactivate += (s, e) => HideDropDown(s, e);
            }
            foreach (var i in SubItems) { i.Click -= HideDropDown; i.Click += HideDropDown; }
            _dropDown.Owner = HostControl.FindForm();
            _dropDown.ClientSize = _dropDown.Controls[0].GetPreferredSize(Size.Empty);
            _dropDown.Location = HostControl.PointToScreen(new Point(0, HostControl.Height));
            _dropDown.Show();
        }
        void HideDropDown(object sender, EventArgs e) => _dropDown?.Hide();
        protected override void ApplyToControl(Control c)
        {
            base.ApplyToControl(c);
            var b = (Button)c;
            b.Image = _image;
            b.TextImageRelation = ImagePosition == eImagePosition.Top ? TextImageRelation.ImageAboveText : TextImageRelation.ImageBeforeText;
            if (!_foreColor.IsEmpty) b.ForeColor = _foreColor;
        }
    }

    public class LabelItem : BaseItem
    {
        protected override Control CreateHostControl() => new Label { AutoSize = true, TextAlign = ContentAlignment.MiddleLeft };
    }

    public class CheckBoxChangeEventArgs : EventArgs
    {
    }
    public delegate void CheckBoxChangeEventHandler(object sender, CheckBoxChangeEventArgs e);

    public class CheckBoxItem : BaseItem
    {
        bool _checked;
        public event CheckBoxChangeEventHandler CheckedChanged;
        public bool Checked
        {
            get => _checked;
            set
            {
                if (_checked == value) return;
                _checked = value;
                UpdateControl();
                CheckedChanged?.Invoke(this, new CheckBoxChangeEventArgs());
            }
        }
        protected override Control CreateHostControl()
        {
            var c = new CheckBox { AutoSize = true };
            c.CheckedChanged += (s, e) => { if (c.Checked != _checked) { Checked = c.Checked; OnClick(); } };
            return c;
        }
        public override void PerformClick() { if (Enabled) { Checked = !Checked; OnClick(); } }
        protected override void ApplyToControl(Control c) { base.ApplyToControl(c); ((CheckBox)c).Checked = _checked; }
    }

    public class ComboBoxItem : BaseItem
    {
        readonly ComboBox _combo = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 140 };
        public ComboBoxItem() { _combo.SelectedIndexChanged += (s, e) => SelectedIndexChanged?.Invoke(this, e); }
        public event EventHandler SelectedIndexChanged;
        public ComboBox.ObjectCollection Items => _combo.Items;
        public int SelectedIndex { get => _combo.SelectedIndex; set => _combo.SelectedIndex = value; }
        public object SelectedItem { get => _combo.SelectedItem; set => _combo.SelectedItem = value; }
        /// <summary>
        /// This is stored only and the combo never shows it, whereas DotNetBar shows the watermark
        /// while nothing is selected.
        /// </summary>
        public string WatermarkText { get; set; } = "";
        protected override Control CreateHostControl() => _combo;
        protected override void ApplyToControl(Control c) { }
        // An entry of a ComboBoxEx keeps its own text; a ribbon combo without one shows its selection.
        public override string Text { get => base.Text != "" ? base.Text : _combo.Text; set => base.Text = value; }
        public override string ToString() => Text;
    }

    /// <summary>A group of items shown as a nested flow panel.</summary>
    public class ItemContainer : BaseItem
    {
        /// <summary>
        /// Items always flow left to right in one row here; DotNetBar's ItemContainer also has a
        /// LayoutOrientation that can stack them vertically.
        /// </summary>
        protected override Control CreateHostControl() => new ItemFlowPanel(SubItems) { AutoSize = true, WrapContents = false };
        protected override void ApplyToControl(Control c) { }
    }

    /// <summary>
    /// This is a plain item container here, without the scrolling gallery of DotNetBar.
    /// </summary>
    public class GalleryContainer : ItemContainer { }

    /// <summary>An item that shows a control of its own.</summary>
    public class ControlContainerItem : BaseItem
    {
        Control _c;
        public Control Control { get => _c; set { _c = value; } }
        protected override Control CreateHostControl() => _c ?? new Panel { Size = Size.Empty };
        protected override void ApplyToControl(Control c) { }
    }

    public class CircularProgressItem : BaseItem
    {
        /// <summary>
        /// It is shown as a standard bar, not drawn as a circle as in DotNetBar, and has no members
        /// to set its value or start it.
        /// </summary>
        readonly ProgressBar _bar = new ProgressBar { Width = 60 };
        protected override Control CreateHostControl() => _bar;
        protected override void ApplyToControl(Control c) { }
    }

    public class RadialMenuItem : ButtonItem { }
}

namespace DevComponents.DotNetBar.Metro
{
    public enum eMetroTileColor { Default, Blue, Crimson, DarkGreen, Green, Lime, LimeGreen, Magenta, Orange, Red, Yellow }

    public class MetroTileFrame : BaseItem
    {
        public Image Image { get; set; }
        public ContentAlignment ImageTextAlignment { get; set; }
        public string Symbol { get; set; } = "";
        public float SymbolSize { get; set; }
        public eMetroTileColor TileColor { get; set; }
        public ElementStyle TileStyle { get; } = new ElementStyle();
        public string TitleText { get; set; } = "";
        public ContentAlignment TitleTextAlignment { get; set; }
    }

    /// <summary>A tile: shown as a large button with its title and text.</summary>
    public class MetroTileItem : BaseItem
    {
        Image _image;
        string _title = "";
        eMetroTileColor _color;
        public Image Image { get => _image; set { _image = value; UpdateControl(); } }
        public ContentAlignment ImageTextAlignment { get; set; }
        public string Symbol { get; set; } = "";
        public float SymbolSize { get; set; }
        public string TitleText { get => _title; set { _title = value ?? ""; UpdateControl(); } }
        public eMetroTileColor TileColor { get => _color; set { _color = value; UpdateControl(); } }
        /// <summary>
        /// AnimationEnabled, AutoRotateFramesInterval, CurrentFrame and Frames are only stored, so
        /// the tile always shows its own title, text and image, while DotNetBar can rotate a tile
        /// through its frames.
        /// </summary>
        public bool AnimationEnabled { get; set; }
        public int AutoRotateFramesInterval { get; set; }
        public int CurrentFrame { get; set; }
        public Collection<MetroTileFrame> Frames { get; } = new Collection<MetroTileFrame>();
        protected override Control CreateHostControl()
        {
            var b = (Button)base.CreateHostControl();
            b.AutoSize = false; b.Size = new Size(150, 80); b.TextImageRelation = TextImageRelation.ImageAboveText;
            return b;
        }
        protected override void ApplyToControl(Control c)
        {
            var text = Tips.Plain(Text).Trim();
            c.Text = _title.Length > 0 && text.Length > 0 ? _title + Environment.NewLine + text : _title + text;
            ((Button)c).Image = _image;
            if (_color != eMetroTileColor.Default) c.BackColor = Color.FromName(_color.ToString());
        }
    }
}

namespace DevComponents.Editors
{
    /// <summary>An entry of a ComboBoxEx; shows its Text.</summary>
    public class ComboItem
    {
        public ComboItem() { }
        public string Text { get; set; } = "";
        public override string ToString() => Text;
    }
}
