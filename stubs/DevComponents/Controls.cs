// Stand-in for DevComponents DotNetBar: the plain controls. Each is the matching WinForms control underneath
// (ButtonX a Button, LabelX a Label, TextBoxX a TextBox, ...); the DotNetBar look-and-feel properties only store values.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ButtonX : Button
    {
        public ButtonX() { UseVisualStyleBackColor = true; }
        bool _checked;
        public bool Checked { get => _checked; set { if (_checked == value) return; _checked = value; CheckedChanged?.Invoke(this, EventArgs.Empty); } }
        public event EventHandler CheckedChanged;
        public eButtonColor ColorTable { get; set; }
        public eImagePosition ImagePosition { get => TextImageRelation == TextImageRelation.ImageAboveText ? eImagePosition.Top : eImagePosition.Left;
            set => TextImageRelation = value == eImagePosition.Top ? TextImageRelation.ImageAboveText : TextImageRelation.ImageBeforeText; }
        public ShapeDescriptor Shape { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public string Symbol { get; set; } = "";
        public eSymbolSet SymbolSet { get; set; }
        public Color SymbolColor { get; set; }
        public float SymbolSize { get; set; }
        public Color TextColor { get => ForeColor; set { if (!value.IsEmpty) ForeColor = value; } }
        string _tooltip = "";
        public string Tooltip { get => _tooltip; set { _tooltip = value ?? ""; Tips.Set(this, _tooltip); } }
    }

    public class LabelX : Label
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public bool FontBold { get => Font.Bold; set => Font = new Font(Font, value ? Font.Style | FontStyle.Bold : Font.Style & ~FontStyle.Bold); }
        StringAlignment _h = StringAlignment.Near, _v = StringAlignment.Center;
        public StringAlignment TextAlignment { get => _h; set { _h = value; Align(); } }
        public StringAlignment TextLineAlignment { get => _v; set { _v = value; Align(); } }
        void Align()
        {
            int row = _v == StringAlignment.Near ? 0 : _v == StringAlignment.Center ? 1 : 2;
            int col = _h == StringAlignment.Near ? 0 : _h == StringAlignment.Center ? 1 : 2;
            TextAlign = (ContentAlignment)(1 << (row * 4 + col));
        }
        public bool WordWrap { get; set; }
    }

    /// <summary>A panel with a title bar; clicking the title (or setting Expanded) folds the panel to its title.</summary>
    public class ExpandablePanel : Panel
    {
        readonly Button _title = new Button { Dock = DockStyle.Top, Height = 26, FlatStyle = FlatStyle.Flat, TextAlign = ContentAlignment.MiddleLeft };
        bool _expanded = true;
        Size _fullSize;
        public ExpandablePanel()
        {
            Controls.Add(_title);
            _title.Click += (s, e) => { if (ExpandOnTitleClick) SetExpanded(!_expanded); };
        }
        protected override void OnControlAdded(ControlEventArgs e) { base.OnControlAdded(e); if (e.Control != _title) _title.SendToBack(); }
        public event ExpandedChangeEventHandler ExpandedChanged;
        public bool Expanded { get => _expanded; set => SetExpanded(value); }
        void SetExpanded(bool value)
        {
            if (value == _expanded) return;
            _expanded = value;
            bool wide = Dock == DockStyle.Left || Dock == DockStyle.Right;
            if (!value) { _fullSize = Size; if (wide) Width = _title.Height; else Height = _title.Height; }
            else if (!_fullSize.IsEmpty) { if (wide) Width = _fullSize.Width; else Height = _fullSize.Height; }
            foreach (Control c in Controls) if (c != _title && HideControlsWhenCollapsed) c.Visible = value;
            ExpandedChanged?.Invoke(this, new ExpandedChangeEventArgs(value));
        }
        public string TitleText { get => _title.Text; set => _title.Text = value; }
        public bool ExpandOnTitleClick { get; set; } = true;
        /// <summary>
        /// Stored only: this stub's title has no separate expand button, so with ExpandOnTitleClick
        /// false a user cannot fold the panel at all, while the real panel still folds through its
        /// expand button.
        /// </summary>
        public eTitleButtonAlignment ExpandButtonAlignment { get; set; }
        public bool HideControlsWhenCollapsed { get; set; }
        public Rectangle ExpandedBounds { get => new Rectangle(Location, _fullSize.IsEmpty ? Size : _fullSize); set => _fullSize = value.Size; }
        public Color CanvasColor { get; set; }
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public Color DisabledBackColor { get; set; }
        public ItemStyle Style { get; } = new ItemStyle();
        public ItemStyle TitleStyle { get; } = new ItemStyle();
    }

    public delegate void ExpandedChangeEventHandler(object sender, ExpandedChangeEventArgs e);
    public class ExpandedChangeEventArgs : EventArgs
    {
        public ExpandedChangeEventArgs(bool newExpandState) { NewExpandState = newExpandState; }
        public bool NewExpandState { get; }
    }

    /// <summary>A button that opens a colour dialog; the chosen colour is SelectedColor.</summary>
    public class ColorPickerButton : Button
    {
        public Color SelectedColor { get; set; } = Color.Black;
        public event EventHandler PopupClose;
        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            // A modal ColorDialog stands in for the real drop-down colour palette; PopupClose is
            // raised after the dialog closes whether or not a colour was chosen.
            using (var d = new ColorDialog { Color = SelectedColor })
                if (d.ShowDialog(FindForm()) == DialogResult.OK) SelectedColor = d.Color;
            PopupClose?.Invoke(this, EventArgs.Empty);
        }
    }
}

namespace DevComponents.DotNetBar.Controls
{
    public class TextBoxX : TextBox
    {
        public ElementStyle Border { get; } = new ElementStyle();
        public Color DisabledBackColor { get; set; }
        /// <summary>
        /// Stored only: Enter still behaves as in a plain TextBox, while the real TextBoxX
        /// suppresses the beep on Enter when this is true.
        /// </summary>
        public bool PreventEnterBeep { get; set; }
    }

    public class ComboBoxEx : ComboBox
    {
        /// <summary>Owner-drawn (as the designer sets it): draws each item's text.</summary>
        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            base.OnDrawItem(e);
            if (e.Index < 0 || e.Index >= Items.Count) return;
            e.DrawBackground();
            TextRenderer.DrawText(e.Graphics, GetItemText(Items[e.Index]), e.Font ?? Font, e.Bounds,
                (e.State & DrawItemState.Selected) != 0 ? SystemColors.HighlightText : ForeColor, TextFormatFlags.Left | TextFormatFlags.VerticalCenter);
            e.DrawFocusRectangle();
        }
        public eDotNetBarStyle Style { get; set; }
    }

    public class CheckBoxX : CheckBox
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public Size CheckSignSize { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public Color TextColor { get => ForeColor; set { if (!value.IsEmpty) ForeColor = value; } }
    }

    public class RichTextBoxEx : RichTextBox
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
    }

    public class ListViewEx : ListView
    {
        public ElementStyle Border { get; } = new ElementStyle();
        public Color DisabledBackColor { get; set; }
    }

    public class DataGridViewX : DataGridView { }

    /// <summary>A slider: a TrackBar.</summary>
    public class Slider : TrackBar
    {
        public Slider() { TickStyle = TickStyle.None; AutoSize = false; Height = 30; }
        public new int Value { get => base.Value; set => base.Value = Math.Max(Minimum, Math.Min(Maximum, value)); }
        public new event EventHandler ValueChanged { add => base.ValueChanged += value; remove => base.ValueChanged -= value; }
    }

    /// <summary>A busy indicator shown as a progress bar (marquee while running).</summary>
    public class CircularProgress : ProgressBar
    {
        bool _running;
        public bool IsRunning { get => _running; set { _running = value; Style = value ? ProgressBarStyle.Marquee : ProgressBarStyle.Continuous; } }
        public Color ProgressColor { get => ForeColor; set => ForeColor = value; }
    }

    public class ProgressBarX : ProgressBar
    {
        public eProgressBarItemColor ColorTable { get; set; }
        /// <summary>
        /// Stored only: no text is drawn on the bar, unlike the real ProgressBarX, which shows its
        /// text over the bar when this is true.
        /// </summary>
        public bool TextVisible { get; set; }
    }

    /// <summary>A rating from 0 to 5 stars, shown as five clickable stars.</summary>
    public class RatingStar : FlowLayoutPanel
    {
        int _rating;
        public RatingStar()
        {
            AutoSize = true;
            for (int i = 1; i <= 5; i++) { int v = i; var b = new Label { Text = "☆", AutoSize = true }; b.Click += (s, e) => RatingValue = v; Controls.Add(b); }
        }
        public int RatingValue
        {
            get => _rating;
            set { _rating = value; for (int i = 0; i < 5; i++) Controls[i].Text = i < value ? "★" : "☆"; }
        }
    }
}

namespace DevComponents.Editors
{
    /// <summary>An integer input: a NumericUpDown.</summary>
    public class IntegerInput : NumericUpDown
    {
        public IntegerInput() { Minimum = int.MinValue; Maximum = int.MaxValue; }
        public new int Value { get => (int)base.Value; set => base.Value = Math.Max(Minimum, Math.Min(Maximum, value)); }
    }
}

namespace DevComponents.Editors.DateTimeAdv
{
    /// <summary>A date/time input: a DateTimePicker that may be empty (unchecked).</summary>
    public class DateTimeInput : DateTimePicker
    {
        public DateTimeInput() { ShowCheckBox = true; Checked = false; }
        public new DateTime Value { get => base.Value; set { base.Value = value; Checked = true; } }
        public bool IsEmpty { get => !Checked; set => Checked = !value; }
    }
}
