// Stand-in for the Outlook interop library (Microsoft.Office.Interop.Outlook: Application, MailItem, Account and
// the enums the program uses). Outlook cannot be had here, so this is a plain stand-in: the session has no
// accounts, and MailItem.Display shows what would be sent (recipients, subject, attachments, body) in a small
// window; nothing is sent.
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Microsoft.Office.Interop.Outlook
{
    public enum OlItemType { olMailItem = 0 }

    public enum OlAccountType { olPop3 = 2 }

    public class Application
    {
        public NameSpace Session { get; } = new NameSpace();

        public object CreateItem(OlItemType itemType) => new MailItem();
    }

    public class NameSpace
    {
        public Accounts Accounts { get; } = new Accounts();
    }

    public class Accounts : IEnumerable
    {
        readonly List<Account> items = new List<Account>();

        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class Account
    {
        public OlAccountType AccountType { get; set; }
    }

    public class Attachments
    {
        internal readonly List<string> Files = new List<string>();

        public void Add(object source) => Files.Add(source?.ToString());
    }

    public class MailItem
    {
        public string To { get; set; } = "";
        public string CC { get; set; } = "";
        public string Subject { get; set; } = "";
        public string HTMLBody { get; set; } = "";
        public Account SendUsingAccount { get; set; }
        public Attachments Attachments { get; } = new Attachments();

        /// <summary>Shows the message in a window; modal when asked (a Boolean true).</summary>
        public void Display(object modal)
        {
            var text = new TextBox
            {
                Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, Dock = DockStyle.Fill, Font = new Font(FontFamily.GenericMonospace, 9),
                Text = "To: " + To + "\r\nCc: " + CC + "\r\nSubject: " + Subject + "\r\nAccount: " + (SendUsingAccount?.AccountType.ToString() ?? "(default)") +
                       "\r\nAttachments: " + string.Join("; ", Attachments.Files) + "\r\n\r\n" + HTMLBody,
            };
            var close = new Button { Text = "Close", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK };
            var form = new Form { Text = "Message (not sent): " + Subject, Size = new Size(520, 360), StartPosition = FormStartPosition.CenterScreen };
            form.Controls.Add(text);
            form.Controls.Add(close);
            form.AcceptButton = close;
            if (modal is bool b && b) { using (form) form.ShowDialog(); }
            else form.Show();
        }
    }
}
