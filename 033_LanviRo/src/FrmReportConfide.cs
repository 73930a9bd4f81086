/*
 * Runs a confidential report dialog: the user describes an issue, ticks one or more recipients
 * from contact controls built by setSharpContacts, and either stays anonymous or gives a name,
 * email and phone with preferred ways to be contacted. The caller sets the anonymity policy, logo,
 * recipients and then their images before showing the form, since Load reads the policy and
 * setImages matches controls already in the panel. Submit validates and sets DialogResult.OK;
 * errors are shown by swapping normPanel for messagePanel rather than opening a message box.
 * Afterwards the caller reads the getters, and all visible text passes through the optional
 * LanguagePhrase translator.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using System.Drawing;
using ApplicationDataDLL;

namespace LanviRo
{
    public partial class FrmReportConfide : Office2007Form
    {
        /// <summary>
        /// Signature of the translator: takes an English phrase and returns the text to display.
        /// </summary>
        public delegate String delLanguageString(String str);
        public event delLanguageString LanguagePhrase;
        /// <summary>
        /// Screen position applied during Load; Point.Empty means leave the designer's placement
        /// alone.
        /// </summary>
        public Point loc = Point.Empty;
        /// <summary>
        /// Read only in Load, so setDisableAnonymousReporting has an effect only when called before
        /// the form is shown.
        /// </summary>
        private Boolean disableAnonymousReporting = false;
        /// <summary>
        /// Running count of ticked recipients, kept by con_checkChanged; btnSubmit counts the ticks
        /// itself instead of using it.
        /// </summary>
        private int chkCount = 0;

        /// <summary>
        /// Size given to every recipient control; with height 80 and a 1-pixel gap, controls sit at
        /// y = 1, 82, 163 and so on.
        /// </summary>
        private Size sharpSize = new Size(434, 80);

        public FrmReportConfide()
        {
            InitializeComponent();
            // Both this subscription and the per-contact ones are removed again in FormClosing.
            pnlSendTo.MouseEnter += new EventHandler(pnlSendTo_MouseEnter);
        }
        
        private void FrmReportConfide_FormClosing(object sender, FormClosingEventArgs e)
        {
            pnlSendTo.MouseEnter -= new EventHandler(pnlSendTo_MouseEnter);
            // Casts every child, so the panel must hold only SharpContactDisplay controls, as
            // setSharpContacts and the designer leave it.
            foreach (Control c in pnlSendTo.Controls)
            {
                ((SharpContactDisplay)c).MouseEnter -= new EventHandler(contact_MouseEnter);
            }
        }
        /// <summary>
        /// Returns the phrase unchanged when no translator is attached, so the form still shows
        /// English text.
        /// </summary>
        private string GetPhrase(String p)
        {
            if (LanguagePhrase != null)
                return LanguagePhrase(p);
            return p;
        }

        private void FrmReportAbuse_Load(object sender, EventArgs e)
        {
            this.Text = GetPhrase("Confide");
            lblIssue.Text = GetPhrase("Please detail the issue you wish to report") + ":";
            lblSendTo.Text = GetPhrase("Please select who you wish to send your report to") + ":";
            lblAnonymous.Text = GetPhrase("Do you wish to remain anonymous?");
            lblPref.Text = GetPhrase("Please contact me by");
            lblConName.Text = GetPhrase("Name");
            lblConEmail.Text = GetPhrase("Email");
            lblConPhone.Text = GetPhrase("Phone");
            chkAnonYes.Text = GetPhrase("Yes");
            chkEmail.Text = GetPhrase("Email");
            chkPhone.Text = GetPhrase("Phone");
            chkText.Text = GetPhrase("Text");
            btnCancel.Text = GetPhrase("Cancel");
            btnSubmit.Text = GetPhrase("Submit");
            chkInPerson.Text = GetPhrase("In Person");
            OkBtn.Text = GetPhrase("OK");

            chkEmail.Enabled = false;
            chkPhone.Enabled = false;
            chkText.Enabled = false;
            chkInPerson.Enabled = false;

            // Setting Checked raises CheckedChanged only on a real change: in the else branch,
            // checking Yes runs chkAnonYes_Click, which hides the contact fields and shrinks the
            // form; here the box already starts unchecked, so the contact fields simply stay
            // visible.
            if (disableAnonymousReporting)
            {
                chkAnonYes.Checked = false;
                lblAnonymous.Visible = false;
                chkAnonYes.Visible = false;
                txtConEmail.Text = "";
                txtConName.Text = "";
                txtConPhone.Text = "";
                lblPref.Visible = true;
                chkEmail.Visible = true;
                chkPhone.Visible = true;
                chkText.Visible = true;
                chkInPerson.Visible = true;
            }
            else
            {
                chkEmail.Enabled = false;
                chkPhone.Enabled = false;
                chkText.Enabled = false;
                txtConEmail.Text = "";
                txtConName.Text = "";
                txtConPhone.Text = "";
                lblPref.Visible = false;
                chkEmail.Visible = false;
                chkPhone.Visible = false;
                chkText.Visible = false;
                chkInPerson.Visible = false;
                chkAnonYes.Checked = true;
            }
            if (!loc.IsEmpty)
            {
                Location = loc;
            }
            
        }
        /// <summary>
        /// Reading Handle forces the window handle to be created if it does not exist yet.
        /// </summary>
        public IntPtr getHandle()
        {
            return Handle;
        }
        
        public void setDisableAnonymousReporting(Boolean val)
        {
            disableAnonymousReporting = val;
        }

        public void setSchoolLogo(Image img)
        {
            lblSchoolLogo.Image = clsUtils.scaleImageDownWtAspectRatio(img, lblSchoolLogo.Size);
        }
        
        public void setImages(string imageData)
        {
            if (imageData==null) return;
            // Expects alternating username and Base64 image fields after a leading field that is
            // skipped: for "x\x01userA\x01IMG", i = 1 matches the contact tagged "userA" and
            // decodes parts[2].
            String[] parts = imageData.Split('\x01');
            for (int i = 1; i < parts.Length; i += 2)
            {
                // Empty usernames are skipped; for a name that matches no contact, nothing
                // changes.
                if (!String.IsNullOrEmpty(parts[i]))
                {
                    foreach (Control c in pnlSendTo.Controls)
                    {
                        if (c.GetType() == typeof(SharpContactDisplay) && (string)((SharpContactDisplay)c).Tag == parts[i])
                        {
                            Image img = clsUtils.ImageFromBase64Str(parts[i + 1]);
                            ((SharpContactDisplay)c).lblImg.Image = clsUtils.scaleImageDownWtAspectRatio(img, ((SharpContactDisplay)c).lblImg.Size); 
                            // Stops at the first contact whose Tag matches, so a duplicate
                            // username only gets an image once.
                            break;
                        }
                    }
                }
            }
        }
        public void setSharpContacts(List<clsTaltetraSettings.clsSharpContact> contacts)
        {
            // Clears previous recipients; with an empty list the panel stays empty and Submit can
            // never pass its recipient check.
            pnlSendTo.Controls.Clear();
            int yPos = 1;
            // With exactly one recipient the control keeps its own default tick state instead of
            // being unticked, so the single choice needs no click.
            Boolean mustSelect = contacts.Count == 1 ? true : false;
            foreach (clsTaltetraSettings.clsSharpContact con in contacts)
			{
                SharpContactDisplay cont = new SharpContactDisplay();
                cont.lblDesc.Text = con.desc;
                // Falls back to the username when no display name is given.
                cont.lblName.Text = String.IsNullOrEmpty(con.name)? con.username : con.name;
                cont.Size = sharpSize;
                // The username stored in Tag is what getSendTo returns and what setImages matches
                // against.
                cont.Tag = con.username;
                cont.BorderStyle = BorderStyle.FixedSingle;
                if(!mustSelect)
                    cont.setChecked(false);
                pnlSendTo.Controls.Add(cont);
                // Placed after Add so the position is relative to the panel; each control is
                // stacked one pixel below the previous one.
                cont.Location = new Point(1, yPos);
                yPos += cont.Height + 1;
                cont.checkChanged += new EventHandler(con_checkChanged);
                cont.MouseEnter += new EventHandler(contact_MouseEnter);
			}
        }

        private void con_checkChanged(object sender, EventArgs e)
        {
            // Exact type match, so events from any other sender are ignored.
            if (sender.GetType() == typeof(SharpContactDisplay))
            {
                if (((SharpContactDisplay)sender).isChecked()) chkCount++;
                else chkCount--;
            }   
        }

        public String getIssue()
        {
            return txtIssue.Text;
        }

        /// <summary>
        /// Joins the usernames of ticked recipients with commas, e.g. "userA,userB", in panel
        /// order; returns an empty string if none are ticked.
        /// </summary>
        public String getSendTo()
        {
            StringBuilder sb = new StringBuilder();
            foreach (SharpContactDisplay c in pnlSendTo.Controls)
            {
                if (c.isChecked())
                {
                    if (sb.Length > 0) sb.Append(",");
                    sb.Append((string)c.Tag);
                }
            }
            return sb.ToString();
        }

        public Boolean IsAnonymous()
        {
            return chkAnonYes.Checked;
        }

        /// <summary>
        /// Builds three lines, Name, Email and Phone, writing "&lt;blank&gt;" for empty fields,
        /// then an optional "To be contacted" line. Name "Sam", no email, phone "123" and Phone
        /// ticked gives "Name: Sam\r\nEmail: &lt;blank&gt;\r\nPhone: 123\r\nTo be contacted: Phone,
        /// " when no translator is attached. Every chosen method, the last included, is followed by
        /// ", ".
        /// </summary>
        public String getContactDetails()
        {

            // Anonymous reports carry no contact details at all.
            if (chkAnonYes.Checked) return "";
            StringBuilder details = new StringBuilder();
            details.Append(GetPhrase("Name"));
            details.Append(": ");
            if (!String.IsNullOrEmpty(txtConName.Text)) details.Append(txtConName.Text);
            else
            {
                details.Append("<");
                details.Append(GetPhrase("blank"));
                details.Append(">");
            }
            details.Append("\r\n");
            details.Append(GetPhrase("Email"));
            details.Append(": ");
            if (!String.IsNullOrEmpty(txtConEmail.Text)) details.Append(txtConEmail.Text);
            else
            {
                details.Append("<");
                details.Append(GetPhrase("blank"));
                details.Append(">");
            }
            details.Append("\r\n");
            details.Append(GetPhrase("Phone"));
            details.Append(": ");
            if (!String.IsNullOrEmpty(txtConPhone.Text)) details.Append(txtConPhone.Text);
            else
            {
                details.Append("<");
                details.Append(GetPhrase("blank"));
                details.Append(">");
            }
            details.Append("\r\n");


            if (chkEmail.Checked || chkInPerson.Checked || chkPhone.Checked || chkText.Checked)
            {
                details.Append(GetPhrase("To be contacted"));
                details.Append(": ");
                if (chkEmail.Checked)
                {
                    details.Append(GetPhrase("Email") + ", ");
                }
                if (chkPhone.Checked)
                {
                    details.Append(GetPhrase("Phone") + ", ");
                }
                if (chkText.Checked)
                {
                    details.Append(GetPhrase("Text") + ", ");
                }
                if (chkInPerson.Checked)
                {
                    details.Append(GetPhrase("In Person") + ", ");
                }
            }
            return details.ToString();
        }
        private void btnSubmit_Click(object sender, EventArgs e)
        {
            // Checks run in order and only the first failure is shown.
            int count = 0;
            foreach (Control c in pnlSendTo.Controls)
            {
                if (((SharpContactDisplay)c).isChecked())
                    count++;
            }
            if (count == 0)
            {
                ShowMessage(GetPhrase("You must send your report to a minimum of 1 user"));
                return;
            }
            // At least five characters: "abcd" is rejected and "abcde" passes.
            if (txtIssue.Text.Length < 5)
            {
                ShowMessage(GetPhrase("Please type a longer description of your Issue"));
                return;
            }
            if (chkAnonYes.Checked == false)
            {
                if (txtConName.Text.Length < 3)
                {
                    ShowMessage(GetPhrase("Please type a contact name longer than 2 characters"));
                    return;
                }
                // Email is checked whenever it is typed or chosen as a contact method, so a
                // filled-in but malformed address blocks submission.
                if (chkEmail.Checked || !String.IsNullOrEmpty(txtConEmail.Text))
                {
                    if (IsValidEmail(txtConEmail.Text) == false)
                    {
                        ShowMessage(GetPhrase("Please enter a valid contact email address"));
                        return;
                    }
                }
                if (chkPhone.Checked || chkText.Checked || !String.IsNullOrEmpty(txtConPhone.Text))
                {
                    if (IsValidPhoneNumber(txtConPhone.Text) == false)
                    {
                        ShowMessage(GetPhrase("Please enter a numeric phone number"));
                        return;
                    }
                }

            }
            // Setting DialogResult on a modally shown form closes it with OK.
            this.DialogResult = DialogResult.OK;
        }
        /// <summary>
        /// The two panels both fill the form, so toggling Visible swaps the whole form content;
        /// OkBtn_Click swaps it back.
        /// </summary>
        private void ShowMessage(string txt)
        {
            lblMessage.Text = txt;
            messagePanel.Visible = true;
            normPanel.Visible = false;
        }

        private void OkBtn_Click(object sender, EventArgs e)
        {
            normPanel.Visible = true;
            messagePanel.Visible = false;
        }

        /// <summary>
        /// Wired to CheckedChanged, so it runs when the box is ticked and when it is cleared. The
        /// email, phone and text preferences are always reset and disabled; they are re-enabled
        /// only by the TextChanged handlers once valid details are typed. Clearing the name fires
        /// txtConName_TextChanged, which resets In Person too.
        /// </summary>
        private void chkAnonYes_Click(object sender, EventArgs e)
        {
            if (chkAnonYes.Checked)
            {
                txtConEmail.Text = "";
                txtConName.Text = "";
                txtConPhone.Text = "";
            }
            chkEmail.Enabled = false;
            chkEmail.Checked = false;
            chkPhone.Enabled = false;
            chkPhone.Checked = false;
            chkText.Enabled = false;
            chkText.Checked = false;
            lblConEmail.Visible = !chkAnonYes.Checked;
            lblConName.Visible = !chkAnonYes.Checked;
            lblConPhone.Visible = !chkAnonYes.Checked;
            txtConEmail.Visible = !chkAnonYes.Checked;
            txtConName.Visible = !chkAnonYes.Checked;
            txtConPhone.Visible = !chkAnonYes.Checked;
            lblPref.Visible = !chkAnonYes.Checked;
            chkEmail.Visible = !chkAnonYes.Checked;
            chkPhone.Visible = !chkAnonYes.Checked;
            chkText.Visible = !chkAnonYes.Checked;
            chkInPerson.Visible = !chkAnonYes.Checked;
            // The form is 81 pixels taller while the contact rows are shown.
            if (!chkAnonYes.Checked)
                Size = new Size(500, 536);
            else Size = new Size(500, 455);
        }

        /// <summary>
        /// In Person can be chosen only when a name has been entered; clearing the name also
        /// unticks it.
        /// </summary>
        private void txtConName_TextChanged(object sender, EventArgs e)
        {
            if (txtConName.TextLength > 0)
            {
                chkInPerson.Enabled = true;
            }
            else
            {
                chkInPerson.Enabled = false;
                chkInPerson.Checked = false;
            }
        }

        /// <summary>
        /// The Email preference is offered only while the address passes IsValidEmail.
        /// </summary>
        private void txtConEmail_TextChanged(object sender, EventArgs e)
        {
            if (IsValidEmail(txtConEmail.Text))
            {
                chkEmail.Enabled = true;
            }
            else
            {
                chkEmail.Enabled = false;
                chkEmail.Checked = false;
            }
        }

        /// <summary>
        /// Phone and Text preferences share one validity check on the phone box.
        /// </summary>
        private void txtConPhone_TextChanged(object sender, EventArgs e)
        {
            if(IsValidPhoneNumber(txtConPhone.Text))
            {
                chkText.Enabled = true;
                chkPhone.Enabled = true;
            }
            else
            {
                chkText.Enabled = false;
                chkText.Checked = false;
                chkPhone.Enabled = false;
                chkPhone.Checked = false;
            }
        }

        /// <summary>
        /// Requires an "@" at index 2 or later that is not the last character: "ab@c" passes,
        /// "a@bc" fails (index 1) and "abc@" fails (nothing after it). Only the first "@" is
        /// examined.
        /// </summary>
        private Boolean IsValidEmail(string txt)
        {
            if (String.IsNullOrEmpty(txt)) return false;
            int at=txt.IndexOf("@");
            if(at!=-1 && txt.Length>2 && (at > 1) && (at < txt.Length-1)) return true;

            return false;
        }

        /// <summary>
        /// Accepts any non-empty text; digits and length are not checked.
        /// </summary>
        private Boolean IsValidPhoneNumber(string txt)
        {
            if (String.IsNullOrEmpty(txt)) return false;
            return true;
        }

        /// <summary>
        /// Gives the recipient panel focus when the pointer enters it; contact_MouseEnter does the
        /// same because the contacts cover most of the panel.
        /// </summary>
        private void pnlSendTo_MouseEnter(object sender, EventArgs e)
        {
            pnlSendTo.Focus();
        }
        private void pnlSendTo_MouseLeave(object sender, EventArgs e)
        {
            txtIssue.Focus();
        }
        private void contact_MouseEnter(object sender, EventArgs e)
        {
            pnlSendTo.Focus();
        }
        private void contact_MouseLeave(object sender, EventArgs e)
        {
            pnlSendTo.Focus();
        }
    }
}
