// Stands in for DevComponents.DotNetBar.MessageBoxEx and LocalizationKeys: a plain modal message form whose
// button captions pass through the LocalizationKeys.LocalizeString event, as the callers localize them.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class LocalizeEventArgs : EventArgs
    {
        public string Key { get; set; }
        public string LocalizedValue { get; set; }
        public bool Handled { get; set; }
    }

    public class DotNetBarManager
    {
        public delegate void LocalizeStringEventHandler(object sender, LocalizeEventArgs e);
    }

    public static class LocalizationKeys
    {
        public const string MessageBoxOkButton = "messageboxokbutton";
        public const string MessageBoxCancelButton = "messageboxcancelbutton";
        public const string MessageBoxYesButton = "messageboxyesbutton";
        public const string MessageBoxNoButton = "messageboxnobutton";
        public const string MessageBoxAbortButton = "messageboxabortbutton";
        public const string MessageBoxRetryButton = "messageboxretrybutton";
        public const string MessageBoxIgnoreButton = "messageboxignorebutton";

        public static event DotNetBarManager.LocalizeStringEventHandler LocalizeString;

        internal static string Localize(string key, string fallback)
        {
            var e = new LocalizeEventArgs { Key = key, LocalizedValue = fallback };
            LocalizeString?.Invoke(null, e);
            return e.Handled && e.LocalizedValue != null ? e.LocalizedValue : fallback;
        }
    }

    public static class MessageBoxEx
    {
        public static bool EnableGlass { get; set; } = true;
        public static bool UseSystemLocalizedString { get; set; }

        public static DialogResult Show(string text) => Show(null, text, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, false);
        public static DialogResult Show(string text, string caption) => Show(null, text, caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, false);
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons) => Show(null, text, caption, buttons, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, false);
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon) => Show(null, text, caption, buttons, icon, MessageBoxDefaultButton.Button1, false);
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton) => Show(null, text, caption, buttons, icon, defaultButton, false);
        public static DialogResult Show(IWin32Window owner, string text) => Show(owner, text, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, false);
        public static DialogResult Show(IWin32Window owner, string text, string caption) => Show(owner, text, caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, false);
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons) => Show(owner, text, caption, buttons, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, false);
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon) => Show(owner, text, caption, buttons, icon, MessageBoxDefaultButton.Button1, false);
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton) => Show(owner, text, caption, buttons, icon, defaultButton, false);

        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton, bool topMost)
        {
            DialogResult[] results;
            switch (buttons)
            {
                case MessageBoxButtons.OKCancel: results = new[] { DialogResult.OK, DialogResult.Cancel }; break;
                case MessageBoxButtons.AbortRetryIgnore: results = new[] { DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore }; break;
                case MessageBoxButtons.YesNoCancel: results = new[] { DialogResult.Yes, DialogResult.No, DialogResult.Cancel }; break;
                case MessageBoxButtons.YesNo: results = new[] { DialogResult.Yes, DialogResult.No }; break;
                case MessageBoxButtons.RetryCancel: results = new[] { DialogResult.Retry, DialogResult.Cancel }; break;
                default: results = new[] { DialogResult.OK }; break;
            }
            using (var form = new Form { Text = caption, TopMost = topMost, FormBorderStyle = FormBorderStyle.FixedDialog, MinimizeBox = false, MaximizeBox = false,
                                         StartPosition = owner == null ? FormStartPosition.CenterScreen : FormStartPosition.CenterParent, AutoSize = true,
                                         AutoSizeMode = AutoSizeMode.GrowAndShrink, Padding = new Padding(12) })
            {
                var layout = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true, Dock = DockStyle.Fill };
                layout.Controls.Add(new Label { Text = text, AutoSize = true, MaximumSize = new Size(480, 0), Margin = new Padding(0, 0, 0, 12) });
                var row = new FlowLayoutPanel { AutoSize = true, Anchor = AnchorStyles.Right };
                for (int i = 0; i < results.Length; i++)
                {
                    string name = results[i].ToString();
                    var b = new Button { Name = name, DialogResult = results[i], Text = LocalizationKeys.Localize("messagebox" + name.ToLowerInvariant() + "button", name) };
                    row.Controls.Add(b);
                    if (i == (int)defaultButton / 256) form.AcceptButton = b;
                    if (results[i] == DialogResult.Cancel || results.Length == 1) form.CancelButton = b;
                }
                layout.Controls.Add(row);
                form.Controls.Add(layout);
                return owner == null ? form.ShowDialog() : form.ShowDialog(owner);
            }
        }
    }
}
