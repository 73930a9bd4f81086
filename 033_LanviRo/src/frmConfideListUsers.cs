/*
 * Lets the user pick contacts from a list of SharpContactDisplay panels, one per contact, stacked
 * vertically in pnlSharpUsers in name order, with each panel's Tag holding the contact's username.
 * The constructor sorts the contacts, builds the panels and sizes the window to fit them. Callers
 * can then call setMaxSelection, setSelectedContacts and setImages. After the dialog closes they
 * read the checked usernames from getUsers. contact_checkChanged keeps chkCount in step with the
 * checks, undoes a check that would exceed maxCount, and sets whether Accept is enabled. Captions
 * are localized on load through LanguagePhrase.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using ApplicationDataDLL;

namespace LanviRo
{
    public class frmConfideListUsers : DevComponents.DotNetBar.Office2007Form
    {
        public delegate string delLanguageString(string str);
        public event delLanguageString LanguagePhrase;
        #region user sharp prospect comparison
        /// <summary>
        /// Orders contacts by display name, which is name when it is non-empty and username
        /// otherwise, so a contact with username "zed" and no name sorts after one named "Amy".
        /// String.Compare here uses the current culture.
        /// </summary>
        class sharpContactComparer : IComparer<clsTaltetraSettings.clsSharpContact>
        {

            public int Compare(clsTaltetraSettings.clsSharpContact x, clsTaltetraSettings.clsSharpContact y)
            {
                string xstr = x.username;
                string ystr = y.username;

                if (!String.IsNullOrEmpty(x.name))
                {
                    xstr = x.name;
                }
                if (!String.IsNullOrEmpty(y.name))
                {
                    ystr = y.name;
                }
               return String.Compare(xstr, ystr);
            }
        }
        #endregion

        private System.ComponentModel.IContainer components = null;
        private DevComponents.DotNetBar.ButtonX btnAccept;
        private DevComponents.DotNetBar.ButtonX BtnCancel;
        private System.Windows.Forms.Panel pnlSharpUsers;
        private DevComponents.DotNetBar.LabelX lblDesc;

        /// <summary>
        /// Each contact panel has this size and is placed Height + 1 = 81 pixels below the previous
        /// one.
        /// </summary>
        Size sharpSize = new Size(434, 80);
        /// <summary>
        /// Number of checked panels, counted by contact_checkChanged and setSelectedContacts.
        /// </summary>
        int chkCount = 0;
        /// <summary>
        /// Upper limit on checked panels, where 0 means no limit because contact_checkChanged skips
        /// the test in that case; the default of 1 allows a single pick.
        /// </summary>
        int maxCount = 1;
        public frmConfideListUsers( List<clsTaltetraSettings.clsSharpContact> users, string message)
        {
            InitializeComponent();
            lblDesc.Text = message;
            // Sorts the caller's list in place, so the caller's list is reordered too.
            users.Sort(new sharpContactComparer());
            int position = 0;
            foreach (clsTaltetraSettings.clsSharpContact contact in users)
            {
                SharpContactDisplay pnlSharp = new SharpContactDisplay();
                pnlSharp.lblDesc.Text = contact.desc;
                pnlSharp.lblName.Text = String.IsNullOrEmpty(contact.name) ? contact.username : contact.name;
                pnlSharp.Size = sharpSize;
                // The username in Tag is the key that setImages, setSelectedContacts and getUsers
                // match on.
                pnlSharp.Tag = contact.username;
                pnlSharp.BorderStyle = BorderStyle.FixedSingle;
                pnlSharp.setChecked(false);
                pnlSharpUsers.Controls.Add(pnlSharp);
                pnlSharp.Location = new Point(0, position);
                // Advances by 81 per panel, so the third panel sits at y = 162.
                position += sharpSize.Height + 1;
                pnlSharp.checkChanged += new EventHandler(contact_checkChanged);
                // Image.FromFile throws when the path does not lead to a readable image, which
                // stops construction.
                if(contact.imgLocation != null && contact.imgLocation != "")
                { 
                    pnlSharp.lblImg.Image = clsUtils.scaleImageDownWtAspectRatio(Image.FromFile(contact.imgLocation), pnlSharp.lblImg.Size);
                }
            }
            btnAccept.Enabled = false;
            // With more than four contacts, the window shows exactly four panels and adds the
            // scroll bar width. With the designer's label bottom of 44, the height is 44 + 8 + 320
            // + 23 + 16 = 411.
            if (users.Count > 4)
            {
                pnlSharpUsers.AutoScroll = true;
                this.ClientSize = new Size(sharpSize.Width + 8 + SystemInformation.VerticalScrollBarWidth, lblDesc.Bottom + 8 + sharpSize.Height * 4 + btnAccept.Height + (8 * 2));
            }
            else
            {
                pnlSharpUsers.AutoScroll = false;
                // Here the height follows position, which is count × 81, so three contacts give a
                // panel area of 243.
                this.ClientSize = new Size(sharpSize.Width + 8, lblDesc.Bottom + 8 + position + BtnCancel.Height + (8 * 2));
            }
        }

        public void setImages(String imageData)
        {
            string[] images = imageData.Split('\u0001');

            for (int i = 1; i < images.Length; i += 2)
            {
                if (!String.IsNullOrEmpty(images[i]))
                {
                    foreach (Control c in pnlSharpUsers.Controls)
                    {
                        if (c.GetType() == typeof(SharpContactDisplay))
                        {
                            if ((string)((SharpContactDisplay)c).Tag == images[i])
                            {
                                Image img = clsUtils.ImageFromBase64Str(images[i + 1]);
                                ((SharpContactDisplay)c).lblImg.Image = clsUtils.scaleImageDownWtAspectRatio(img, ((SharpContactDisplay)c).lblImg.Size);
                                // Only the first panel with a matching username gets the image.
                                break;
                            }
                        }
                    }
                }
            }
        }

        private void frmConfideListUsers_Load(object sender, EventArgs e)
        {
            BtnCancel.Text = GetPhrase("Cancel");
            btnAccept.Text = GetPhrase("OK");
            this.Text = GetPhrase("Confide");
        }
        internal string GetPhrase(string p)
        {
            if (LanguagePhrase != null)
            {
                return LanguagePhrase(p);
            }
            return p;
        }
        void contact_checkChanged(object sender, EventArgs e)
        {
            if (sender.GetType() == typeof(SharpContactDisplay))
            {
                SharpContactDisplay pnlSharp = (SharpContactDisplay)sender;
                if (pnlSharp.isChecked())
                {
                    chkCount++;
                }
                else
                {
                    chkCount--;
                }
                btnAccept.Enabled = true;
                // With maxCount 1 and one panel already checked, checking a second raises chkCount
                // to 2, so that panel is unchecked again and the count drops back to 1.
                if (maxCount != 0 && chkCount > maxCount)
                {
                    pnlSharp.setChecked(!pnlSharp.isChecked());
                    chkCount--;
                }
                else if (chkCount == 0)
                {
                    btnAccept.Enabled = false;
                }
            }
        }
        public void setMaxSelection(int newCount)
        {
            maxCount = newCount;
        }
        /// <summary>
        /// Matching is a substring test on the whole string, so a username such as "ann" also
        /// matches inside "joanne". Panels that are already checked are skipped so they are not
        /// counted twice, and maxCount is not applied here.
        /// </summary>
        public void setSelectedContacts(string selContacts)
        {
            foreach (object c in pnlSharpUsers.Controls)
            {
                if (c.GetType() == typeof(SharpContactDisplay))
                {
                    if (selContacts.Contains((string)(((SharpContactDisplay)c).Tag))
                        && !((SharpContactDisplay)c).isChecked())
                    {
                        ((SharpContactDisplay)c).setChecked(true);
                        chkCount++;
                    }
                }
            }
            if (chkCount > 0)
            {
                btnAccept.Enabled = true;
            }         
        }

        /// <summary>
        /// Usernames come back in panel order, which is the sorted order, and the array is empty
        /// when nothing is checked.
        /// </summary>
        public string[] getUsers()
        {
            List<string> contacts = new List<string>();

            foreach(Control c in pnlSharpUsers.Controls)
            {
                if(c.GetType() ==typeof(SharpContactDisplay))
                {
                    if(((SharpContactDisplay)c).isChecked())
                    {
                        contacts.Add((String)((SharpContactDisplay)c).Tag);
                    }
                }
            }
            return contacts.ToArray();
        }

        protected override void Dispose(bool disposing)
        {
            // Detaches the change handler from every contact panel before the form and its
            // controls are disposed.
            foreach (object c in pnlSharpUsers.Controls)
            {
                if (c.GetType() == typeof(SharpContactDisplay))
                {
                    ((SharpContactDisplay)c).checkChanged -= contact_checkChanged;
                }
            }

            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        private void InitializeComponent()
        {
            this.btnAccept = new DevComponents.DotNetBar.ButtonX();
            this.BtnCancel = new DevComponents.DotNetBar.ButtonX();
            this.pnlSharpUsers = new System.Windows.Forms.Panel();
            this.lblDesc = new DevComponents.DotNetBar.LabelX();
            this.SuspendLayout();
            // 
            // btnAccept
            // 
            this.btnAccept.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnAccept.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAccept.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
            this.btnAccept.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnAccept.Location = new System.Drawing.Point(358, 296);
            this.btnAccept.Name = "btnAccept";
            this.btnAccept.Size = new System.Drawing.Size(75, 23);
            this.btnAccept.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnAccept.TabIndex = 0;
            this.btnAccept.Text = "Select";
            // 
            // BtnCancel
            // 
            this.BtnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.BtnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.BtnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
            this.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.BtnCancel.Location = new System.Drawing.Point(277, 296);
            this.BtnCancel.Name = "BtnCancel";
            this.BtnCancel.Size = new System.Drawing.Size(75, 23);
            this.BtnCancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.BtnCancel.TabIndex = 1;
            this.BtnCancel.Text = "Cancel";
            // 
            // pnlSharpUsers
            // 
            this.pnlSharpUsers.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.pnlSharpUsers.AutoScroll = true;
            this.pnlSharpUsers.Location = new System.Drawing.Point(1, 50);
            this.pnlSharpUsers.Name = "pnlSharpUsers";
            this.pnlSharpUsers.Size = new System.Drawing.Size(435, 239);
            this.pnlSharpUsers.TabIndex = 2;
            // 
            // lblDesc
            // 
            this.lblDesc.BackColor = System.Drawing.Color.Transparent;
            // 
            // 
            // 
            this.lblDesc.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblDesc.Location = new System.Drawing.Point(1, 2);
            this.lblDesc.Name = "lblDesc";
            this.lblDesc.Size = new System.Drawing.Size(435, 42);
            this.lblDesc.TabIndex = 3;
            this.lblDesc.Text = "decription";
            this.lblDesc.TextAlignment = System.Drawing.StringAlignment.Center;
            this.lblDesc.WordWrap = true;
            // 
            // frmConfideListUsers
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(438, 322);
            this.Controls.Add(this.lblDesc);
            this.Controls.Add(this.pnlSharpUsers);
            this.Controls.Add(this.BtnCancel);
            this.Controls.Add(this.btnAccept);
            this.DoubleBuffered = true;
            this.EnableGlass = false;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.Name = "frmConfideListUsers";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "frmSharpReplaceUser";
            this.Load += new System.EventHandler(this.frmConfideListUsers_Load);
            this.ResumeLayout(false);

        }
    }
}
