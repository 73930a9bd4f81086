/*
 * Asks how to resolve a duplicate name by showing the existing image on one button and the new
 * image on another. The first button sets DialogResult.No. The second toggles a filename box and
 * OK button, and OK sets Yes only for an acceptable new name. getNewName returns whatever the box
 * holds, so read it after Yes.
 */
using DevComponents.DotNetBar;
using System;
using System.Drawing;
using System.Windows.Forms;
using ClientExam.Properties;

namespace ClientExam.GeneralUseControls
{
    public partial class ImageChoiceDialogBox : Office2007Form
    {
        private Image existImg;
        private Image newImg;
        private string newName;

        public ImageChoiceDialogBox(Image p_existImg, Image p_newImg, string p_newName)
        {
            existImg = p_existImg;
            newImg = p_newImg;
            newName = p_newName;
            // This creates the controls, so it must come first. The lines below then replace
            // designer texts with translated phrases and designer images with the given ones.
            InitializeComponent();
            this.Icon = Resources.taltetraIcon;
            lblQuestion.Text = ClientShell.getLanguagePhrase("Duplicate name already exists, please pick an option.");
            btn1.Text = ClientShell.getLanguagePhrase("Reuse File already Imported.");
            btn2.Text = ClientShell.getLanguagePhrase("Use new File and Rename.");
            this.Text = ClientShell.getLanguagePhrase("Name Already Exists");


            btn1.Image = existImg;
            btn2.Image = newImg;
            txtFilename.Text = newName;
            txtFilename.Visible = false;
        }

        private void btn1_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.No;
        }

        private void btn2_Click(object sender, EventArgs e)
        {
            if (!txtFilename.Visible)
            {
                // Opening the box restarts from the proposed name, discarding earlier edits.
                txtFilename.Text = newName;
                txtFilename.Visible = true;
                btnAccept.Visible = true;
                btn2.Checked = true;
            }
            else
            {
                txtFilename.Visible = false;
                btnAccept.Visible = false;
                btn2.Checked = false;
            }
        }

        public string getNewName()
        {
            return txtFilename.Text;
        }

        private void txtFilename_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                // Return only moves focus to OK; it does not set the result.
                btnAccept.Focus();
            }
        }

        private void btnAccept_Click(object sender, EventArgs e)
        {
            // With proposed name "a.png", typing "b" (one character) or "a.png" leaves the dialog
            // open, while "b.png" sets Yes.
            if (!string.IsNullOrEmpty(txtFilename.Text) && txtFilename.Text.Length>1 && !txtFilename.Text.Equals(newName))
            {
                DialogResult = DialogResult.Yes;
            }
        }
    }
}
