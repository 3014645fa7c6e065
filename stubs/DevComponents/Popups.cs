// Stand-in for DevComponents DotNetBar: pop-ups. DesktopAlert and ToastNotification show a small borderless window with
// the message that closes itself after its time; Flyout pops its Content up next to its TargetControl; SuperTooltip
// shows a ToolTip; TouchKeyboard is declared only.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>A small transient window with a message, closed by a timer or a click.</summary>
    public class TransientMessageWindow : Form
    {
        readonly Timer _timer = new Timer();
        internal TransientMessageWindow(string text, Image image, Color back, int milliseconds)
        {
            FormBorderStyle = FormBorderStyle.None; ShowInTaskbar = false; TopMost = true; StartPosition = FormStartPosition.Manual;
            BackColor = back.IsEmpty ? Color.FromArgb(45, 45, 48) : back; ForeColor = Color.White;
            var flow = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Location = new Point(10, 10) };
            if (image != null) flow.Controls.Add(new PictureBox { Image = image, SizeMode = PictureBoxSizeMode.Zoom, Size = new Size(24, 24) });
            var label = new Label { Text = text, AutoSize = true, MaximumSize = new Size(400, 0), Padding = new Padding(4) };
            flow.Controls.Add(label);
            Controls.Add(flow);
            ClientSize = flow.GetPreferredSize(Size.Empty) + new Size(20, 20);
            label.Click += (s, e) => OnClick(e);
            _timer.Interval = Math.Max(1, milliseconds);
            _timer.Tick += (s, e) => Close();
        }
        protected override bool ShowWithoutActivation => true;
        protected override void OnShown(EventArgs e) { base.OnShown(e); _timer.Start(); }
        protected override void OnFormClosed(FormClosedEventArgs e) { _timer.Dispose(); base.OnFormClosed(e); }
        internal static Point Place(Rectangle area, Size size, int col, int row)
        {
            int x = col == 0 ? area.Left + 8 : col == 1 ? area.Left + (area.Width - size.Width) / 2 : area.Right - size.Width - 8;
            int y = row == 0 ? area.Top + 8 : row == 1 ? area.Top + (area.Height - size.Height) / 2 : area.Bottom - size.Height - 8;
            return new Point(x, y);
        }
    }

    public static class ToastNotification
    {
        public static Color ToastBackColor { get; set; } = Color.Empty;
        /// <summary>Shows the message over the parent control (position) for the given milliseconds.</summary>
        public static void Show(Control parent, string message, Image image = null, int timeoutInterval = 1000,
            eToastGlowColor glowColor = eToastGlowColor.None, eToastPosition toastPosition = eToastPosition.BottomCenter)
        {
            // glowColor is ignored, while DotNetBar draws the toast with a glow in that colour.
            var w = new TransientMessageWindow(message, image, ToastBackColor, timeoutInterval);
            var size = w.Size;
            var area = parent != null && parent.IsHandleCreated ? parent.RectangleToScreen(parent.ClientRectangle) : Screen.PrimaryScreen.WorkingArea;
            int p = (int)toastPosition;
            w.Location = TransientMessageWindow.Place(area, size, p % 3, p / 3);
            w.Show();
        }
    }

    public class SuperTooltipInfo
    {
        public SuperTooltipInfo() { }
        public string HeaderText { get; set; } = "";
        public bool FooterVisible { get; set; } = true;
        public string BodyText { get; set; } = "";
        public Image BodyImage { get; set; }
    }

    /// <summary>Shows a SuperTooltipInfo as the ToolTip of a control (header as title, body as text).</summary>
    public class SuperTooltip : Component
    {
        readonly ToolTip _tip = new ToolTip();
        public void SetSuperTooltip(object target, SuperTooltipInfo info)
        {
            if (target is Control c)
            {
                if (info == null) { _tip.SetToolTip(c, null); return; }
                // ToolTipTitle belongs to the one shared ToolTip, so the header of the latest call
                // shows over every control of this SuperTooltip, whereas DotNetBar shows each
                // control its own header. FooterVisible and BodyImage go unused.
                _tip.ToolTipTitle = info.HeaderText;
                _tip.SetToolTip(c, info.BodyText);
            }
            else if (target is BaseItem i) i.Tooltip = info == null ? "" : info.BodyText;
        }
        protected override void Dispose(bool disposing) { if (disposing) _tip.Dispose(); base.Dispose(disposing); }
    }
}

namespace DevComponents.DotNetBar.Controls
{
    public enum eAlertPosition { TopLeft, TopCenter, TopRight, MiddleLeft, MiddleCenter, MiddleRight, BottomLeft, BottomCenter, BottomRight }
    public enum eDesktopAlertColor { Default, NoChange, Blue, Blue2, Green, Red, Gold, Gray, DarkRed, DarkSlateGray, Lavender, Lime, White, Office2016Blue }
    public enum eFlyoutDisplayMode { MouseClick, MouseHover, Manual }

    /// <summary>The window of a desktop alert.</summary>
    public class DesktopAlertWindow : TransientMessageWindow
    {
        internal DesktopAlertWindow(string text, Color back, int milliseconds) : base(text, null, back, milliseconds) { }
    }

    public static class DesktopAlert
    {
        public static bool PlaySound { get; set; } = true;
        // Mono's sound player loops for ever on a thread-pool thread when no playback device opens: the alert sounds only where one exists.
        static readonly bool canPlay = Environment.OSVersion.Platform == PlatformID.Win32NT || (System.IO.Directory.Exists("/dev/snd") && System.IO.Directory.GetFiles("/dev/snd", "pcm*p").Length > 0);
        static Color ColorOf(eDesktopAlertColor c) =>
            c == eDesktopAlertColor.Default || c == eDesktopAlertColor.NoChange ? Color.Empty
            : c == eDesktopAlertColor.Office2016Blue || c == eDesktopAlertColor.Blue2 ? Color.SteelBlue : Color.FromName(c.ToString());
        /// <summary>Shows the alert on the screen's edge for autoCloseTimeOut seconds; a click calls alertClickAction(alertId).</summary>
        public static void Show(string text, string symbol = "", eSymbolSet symbolSet = eSymbolSet.Default, Color symbolColor = default(Color),
            eDesktopAlertColor alertColor = eDesktopAlertColor.Default, eAlertPosition position = eAlertPosition.BottomRight,
            int autoCloseTimeOut = 5, long alertId = 0, Action<long> alertClickAction = null)
        {
            // symbol, symbolSet and symbolColor are ignored, so the alert shows text only, where
            // DotNetBar shows the symbol beside it.
            var w = new DesktopAlertWindow(text, ColorOf(alertColor), autoCloseTimeOut * 1000) ;
            if (alertClickAction != null) w.Click += (s, e) => { alertClickAction(alertId); w.Close(); };
            if (PlaySound && canPlay) System.Media.SystemSounds.Asterisk.Play();
            int p = (int)position;
            w.Location = TransientMessageWindow.Place(Screen.PrimaryScreen.WorkingArea, w.Size, p % 3, p / 3);
            w.Show();
        }
    }

    /// <summary>Shows its Content in a pop-up next to its TargetControl.</summary>
    public class Flyout : Component
    {
        Form _popup;
        public Control Content { get; set; }
        public Control TargetControl { get; set; }
        public eFlyoutDisplayMode DisplayMode { get; set; }
        public event EventHandler PrepareContent;
        public void Show()
        {
            PrepareContent?.Invoke(this, EventArgs.Empty);
            if (Content == null) return;
            Close();
            Content.Parent?.Controls.Remove(Content);
            Content.Visible = true;
            Content.Dock = DockStyle.Fill;
            _popup = new Form { FormBorderStyle = FormBorderStyle.FixedToolWindow, ShowInTaskbar = false, StartPosition = FormStartPosition.Manual,
                ClientSize = Content.Size, Owner = TargetControl?.FindForm() };
            _popup.Controls.Add(Content);
            // DisplayMode only decides whether losing focus closes the pop-up. Nothing opens it on
            // a click or hover of TargetControl, as DotNetBar does for MouseClick and MouseHover,
            // so Show must be called.
            if (DisplayMode != eFlyoutDisplayMode.Manual) _popup.Deactivate += (s, e) => Close();
            _popup.FormClosing += (s, e) => { var f = (Form)s; f.Controls.Remove(Content); if (_popup == f) _popup = null; };
            if (TargetControl != null && TargetControl.IsHandleCreated) _popup.Location = TargetControl.PointToScreen(new Point(TargetControl.Width, 0));
            else _popup.Location = Cursor.Position;
            _popup.Show();
        }
        public void Close()
        {
            var p = _popup;
            _popup = null;
            if (p == null) return;
            p.Close();
            p.Dispose();
        }
    }
}

namespace DevComponents.DotNetBar.Keyboard
{
    /// <summary>The on-screen keyboard; declared only by the program (a Component here).</summary>
    public class TouchKeyboard : Component { }
}
