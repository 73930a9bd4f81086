using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using ApplicationDataDLL;
using LanviRo;
using Xunit;

namespace Product.Tests.DotNetBar
{
    public class LanviRoTests
    {
        static T Ctl<T>(Control root, string name) where T : Control => (T)root.Controls.Find(name, true)[0];

        static void Click(Control c) =>
            typeof(Control).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(c, new object[] { EventArgs.Empty });

        static clsTaltetraSettings.clsSharpContact Contact(string username, string name) =>
            new clsTaltetraSettings.clsSharpContact { username = username, name = name, desc = "Staff" };

        [Fact]
        public void ConfideWelcome_ContinueClosesWithOkAndKeepsPosition()
        {
            using (var form = new FrmConfideWelcome())
            {
                form.LanguagePhrase += p => "[" + p + "]";
                form.setWelcomeText("Tell us anything.");
                form.Show();
                Assert.Equal("[Confide]", form.Text);
                Assert.Equal("Tell us anything.", Ctl<Label>(form, "lblWelcomeDesc").Text);

                form.Location = new Point(40, 50);
                Ctl<Button>(form, "btnContinue").PerformClick();
                Assert.Equal(DialogResult.OK, form.DialogResult);
                Assert.Equal(new Point(40, 50), form.loc);
            }
        }

        [Fact]
        public void ReportConfide_AnonymousReportNeedsAContactAndALongerIssue()
        {
            using (var form = new FrmReportConfide())
            {
                form.setSharpContacts(new List<clsTaltetraSettings.clsSharpContact> { Contact("alice", "Alice"), Contact("bob", null) });
                form.Show();
                var panel = Ctl<Panel>(form, "pnlSendTo");
                Assert.Equal("bob", ((SharpContactDisplay)panel.Controls[1]).lblName.Text);

                Ctl<Button>(form, "btnSubmit").PerformClick();
                Assert.Equal("You must send your report to a minimum of 1 user", Ctl<Label>(form, "lblMessage").Text);
                Assert.False(Ctl<Panel>(form, "normPanel").Visible);
                Ctl<Button>(form, "OkBtn").PerformClick();

                Click(panel.Controls[1]);
                Ctl<TextBox>(form, "txtIssue").Text = "Mean";
                Ctl<Button>(form, "btnSubmit").PerformClick();
                Assert.Equal("Please type a longer description of your Issue", Ctl<Label>(form, "lblMessage").Text);
                Ctl<Button>(form, "OkBtn").PerformClick();

                Ctl<TextBox>(form, "txtIssue").Text = "Mean messages";
                Ctl<Button>(form, "btnSubmit").PerformClick();
                Assert.Equal(DialogResult.OK, form.DialogResult);
                Assert.True(form.IsAnonymous());
                Assert.Equal("bob", form.getSendTo());
                Assert.Equal("Mean messages", form.getIssue());
                Assert.Equal("", form.getContactDetails());
            }
        }

        [Fact]
        public void ReportConfide_NamedReportChecksNameAndEmailAndListsContactDetails()
        {
            using (var form = new FrmReportConfide())
            {
                form.setSharpContacts(new List<clsTaltetraSettings.clsSharpContact> { Contact("alice", "Alice") });
                form.Show();
                Ctl<TextBox>(form, "txtIssue").Text = "Mean messages";
                Ctl<CheckBox>(form, "chkAnonYes").Checked = false;
                Assert.True(Ctl<TextBox>(form, "txtConName").Visible);

                Ctl<TextBox>(form, "txtConName").Text = "Al";
                Ctl<Button>(form, "btnSubmit").PerformClick();
                Assert.Equal("Please type a contact name longer than 2 characters", Ctl<Label>(form, "lblMessage").Text);
                Ctl<Button>(form, "OkBtn").PerformClick();

                Ctl<TextBox>(form, "txtConName").Text = "Alan";
                Ctl<TextBox>(form, "txtConEmail").Text = "a@school";
                Assert.False(Ctl<CheckBox>(form, "chkEmail").Enabled);
                Ctl<Button>(form, "btnSubmit").PerformClick();
                Assert.Equal("Please enter a valid contact email address", Ctl<Label>(form, "lblMessage").Text);
                Ctl<Button>(form, "OkBtn").PerformClick();

                Ctl<TextBox>(form, "txtConEmail").Text = "al@school";
                Assert.True(Ctl<CheckBox>(form, "chkEmail").Enabled);
                Ctl<CheckBox>(form, "chkEmail").Checked = true;
                Ctl<Button>(form, "btnSubmit").PerformClick();
                Assert.Equal(DialogResult.OK, form.DialogResult);
                Assert.False(form.IsAnonymous());
                Assert.Equal("alice", form.getSendTo());
                Assert.Equal("Name: Alan\r\nEmail: al@school\r\nPhone: <blank>\r\nTo be contacted: Email, ", form.getContactDetails());
            }
        }

        [Fact]
        public void ConfideListUsers_SortsByNameAndKeepsToTheMaximumSelection()
        {
            var users = new List<clsTaltetraSettings.clsSharpContact> { Contact("zed", "Carol"), Contact("amy", null), Contact("bert", "Bert") };
            using (var form = new frmConfideListUsers(users, "Pick someone"))
            {
                form.Show();
                var panel = Ctl<Panel>(form, "pnlSharpUsers");
                var accept = Ctl<Button>(form, "btnAccept");
                Assert.Equal(new[] { "amy", "Bert", "Carol" }, Array.ConvertAll(new[] { 0, 1, 2 }, i => ((SharpContactDisplay)panel.Controls[i]).lblName.Text));
                Assert.False(accept.Enabled);

                Click(panel.Controls[1]);
                Click(panel.Controls[2]);
                Assert.Equal(new[] { "bert" }, form.getUsers());
                Assert.True(accept.Enabled);
                Click(panel.Controls[1]);
                Assert.Empty(form.getUsers());
                Assert.False(accept.Enabled);

                form.setMaxSelection(2);
                form.setSelectedContacts("amy,zed");
                Assert.Equal(new[] { "amy", "zed" }, form.getUsers());
                Assert.True(accept.Enabled);
            }
        }

        [Fact]
        public void Utils_ScaleImagesDownKeepingAspectAndRoundTripBase64()
        {
            var wide = new Bitmap(200, 100);
            var scaled = clsUtils.scaleImageDownWtAspectRatio(wide, new Size(50, 50));
            Assert.Equal(new Size(50, 25), scaled.Size);
            var small = new Bitmap(20, 10);
            Assert.Same(small, clsUtils.scaleImageDownWtAspectRatio(small, new Size(50, 50)));
            Assert.Null(clsUtils.scaleImageDownWtAspectRatio(null, new Size(50, 50)));

            Assert.Equal(new Size(200, 100), clsUtils.ImageFromBase64Str(clsUtils.ConvertImageToBase64Str(wide)).Size);
            Assert.Null(clsUtils.ImageFromBase64Str(null));
            Assert.Equal(3145728, clsUtils.ConvertMBtoBytes(3));
            Assert.Equal(2, clsUtils.ConvertBytestoMB(3145727));
        }

        [Fact]
        public void Utils_CopyFilesRecursivelyCopiesSubfoldersAndOverwrites()
        {
            var root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")));
            try
            {
                var source = root.CreateSubdirectory("src");
                File.WriteAllText(Path.Combine(source.CreateSubdirectory("a/b").FullName, "deep.txt"), "deep");
                File.WriteAllText(Path.Combine(source.FullName, "top.txt"), "new");
                var target = root.CreateSubdirectory("dst");
                File.WriteAllText(Path.Combine(target.FullName, "top.txt"), "old");

                clsUtils.CopyFilesRecursively(source, target);
                Assert.Equal("deep", File.ReadAllText(Path.Combine(target.FullName, "a", "b", "deep.txt")));
                Assert.Equal("new", File.ReadAllText(Path.Combine(target.FullName, "top.txt")));
            }
            finally { root.Delete(true); }
        }
    }
}
