/*
 * Edits the colour palette of a colour-picture answer. A working colour in colorBlock1 is picked
 * from the colour comb or a colour dialog, then added to or removed from the palette, and check
 * boxes switch palette options. Changes go straight into the ColourPic's PaletteObj, after which
 * the EditColourPicCtrl updates its palette display and the answer is saved. In the other
 * direction, the panel listens to the control's fore- and erase-colour events. It stores those
 * colours as the palette's default fore and back colours and shows them as the working colour.
 * Only the Add button puts the working colour into the palette.
 */
#region

using System;
using System.Drawing;
using System.Windows.Forms;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.UserControls.ColorPicUI;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using DevComponents.DotNetBar.ColorPickers;
using examlib.UserControls.PaintControls;
using System.ComponentModel;

#endregion

namespace ClientExam.QuestionWizard.ColorPicEditPanels
{
    public class EditPanelColorPicPalette : SuperEditPanel
    {
        #region Properties

        private readonly EditColourPicCtrl _ctrl;
        private readonly ColourPic _answer;

        #endregion

        #region Constructors

        public EditPanelColorPicPalette(ColourPic answer, EditColourPicCtrl ctrl)
        {
            init(answer, ctrl);
            _answer = answer;
            _ctrl = ctrl;
            
            InitializeComponent();

            // hack to pre-init the surface area so the first update is fast.
            // not sure why it's slow on first paword frame, it's just
            // a plane panel that hasn't been drawn to yet.
            // we might be able to remove this when we have the painting
            // done earlier, but it will still have the delay each time a new area
            // has it's first draw occur.

            IntPtr handle = Handle;

            DoubleBuffered = true;

            btnAddToPalette.Text = ClientShell.getLanguagePhrase("Add To Palette");
            btnPaletteRemove.Text = ClientShell.getLanguagePhrase("Remove From Palette");
            chkFill.Text = ClientShell.getLanguagePhrase("Enable Fill");
            chkText.Text = ClientShell.getLanguagePhrase("Enable Text");
            // The check boxes are set from the palette before their CheckedChanged handlers are
            // attached, so loading the current state does not trigger a save.
            chkFill.Checked = _answer.PaletteObj.FillEnabled;
            chkText.Checked = _answer.PaletteObj.TextEnabled;
            chkFill.CheckedChanged += chkFill_CheckedChanged;
            chkText.CheckedChanged += chkText_CheckedChanged;
            colorCombControl1.SelectedColorChanged += colorCombControl1_SelectedColorChanged;
            
            btnAddToPalette.Click += btnAddToPalette_Click;
            btnPaletteRemove.Click += btnPaletteRemove_Click;

            // Colours picked in the control flow back to this panel through these two events.
            _ctrl.ForeColorChange += ForeColorChanged;
            _ctrl.EraseColorChange += EraseColorChanged;

            // The working colour starts as blue when the panel opens.
            colorBlock1.color = Color.Blue;
            colorBlock1.Cursor = Cursors.Hand;
            
            chkText.Visible = false; // don't need it visible.
            VisibleChanged += EditPanelColorPicPalette_VisibleChanged;
        }

        #endregion

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Palette Edit");
        }

        public override String ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("the Palette Editor");
        }

        ~EditPanelColorPicPalette()
        {
            _ctrl.ForeColorChange -= ForeColorChanged;
            _ctrl.EraseColorChange -= EraseColorChanged;
        }

        /// <summary>
        /// May be raised on another thread, so it re-posts itself to the UI thread with BeginInvoke
        /// and returns. The UI-thread pass stores the colour as the palette's default back colour,
        /// saves and redisplays, and shows the colour in colorBlock1.
        /// </summary>
        private void EraseColorChanged(object sender, ColorChangeEventArgs e)
        {
            if (this.InvokeRequired)
            {
                BeginInvoke(new delPenChange(this.EraseColorChanged), sender, e);
            }
            else
            {
                _answer.PaletteObj.DefaultBackColor = e.color;
                this.saveAndReDisplayAnswer();

                colorBlock1.color = e.color;
            }
        }
        /// <summary>
        /// Same pattern as EraseColorChanged, except that the colour becomes the palette's default
        /// fore colour.
        /// </summary>
        private void ForeColorChanged(object sender, ColorChangeEventArgs e)
        {
            if (this.InvokeRequired)
            {
                BeginInvoke(new delPenChange(this.ForeColorChanged), sender, e);
            }
            else
            {
                _answer.PaletteObj.DefaultForeColor = e.color;
                this.saveAndReDisplayAnswer();

                colorBlock1.color = e.color;
            }
        }

        private void EditPanelColorPicPalette_VisibleChanged(object sender, EventArgs e)
        {
            // When shown, the panel asks the control to display its palette.
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Select the left and right mouse starting colors,")+"\r\n"+
                              ClientShell.getLanguagePhrase("Edit the palette colours and options available."));
                _ctrl.showPalette();
            }
        }


        /// <summary>
        /// Only changes the working colour; the palette is untouched until Add or Remove is
        /// clicked.
        /// </summary>
        private void colorCombControl1_SelectedColorChanged(object sender, EventArgs e)
        {
            colorBlock1.color = colorCombControl1.SelectedColor;
        }

        private void chkFill_CheckedChanged(object sender, EventArgs e)
        {
            _answer.PaletteObj.FillEnabled = chkFill.Checked;
            _ctrl.UpdatePaletteDisplay();
            SaveOnly();
        }

        private void btnAddToPalette_Click(object sender, EventArgs e)
        {
            // Adding stops at StaticValues.MaxItems palette colours; any handling of a colour
            // already present is left to AddColor.
            if (_answer.PaletteObj.NumOfPaletteColors < examdata.StaticValues.MaxItems)
            {
                _answer.PaletteObj.AddColor(colorBlock1.color);
                _ctrl.UpdatePaletteDisplay();
                SaveOnly();
            }
            else
            {
                MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."),
                                ClientShell.getLanguagePhrase("Maximum Items Reached"));
            }
        }

        /// <summary>
        /// chkText is hidden in the constructor, so this runs only if its Checked value changes
        /// some other way.
        /// </summary>
        private void chkText_CheckedChanged(object sender, EventArgs e)
        {
            _answer.PaletteObj.TextEnabled = chkText.Checked;
            _ctrl.UpdatePaletteDisplay();
            SaveOnly();
        }

        private void btnPaletteRemove_Click(object sender, EventArgs e)
        {
            // Removal goes by the working colour, so that colour must first be set to the palette
            // colour to be removed.
            _answer.PaletteObj.RemoveColor(colorBlock1.color);

            // Colours are compared by their A, R, G and B components rather than with ==, because
            // Color equality also compares names, and Color.Blue would not equal the same ARGB
            // made with FromArgb. If the removed colour was the default fore colour, it falls back
            // to PaletteColors[0], provided the palette still holds at least one colour.
            if (_answer.PaletteObj.DefaultForeColor.A == colorBlock1.color.A)
                if (_answer.PaletteObj.DefaultForeColor.R == colorBlock1.color.R)
                    if (_answer.PaletteObj.DefaultForeColor.G == colorBlock1.color.G)
                        if (_answer.PaletteObj.DefaultForeColor.B == colorBlock1.color.B && _answer.PaletteObj.NumOfPaletteColors > 0)
                            _answer.PaletteObj.DefaultForeColor = _answer.PaletteObj.PaletteColors[0];
            // Likewise the default back colour falls back to PaletteColors[1], but only when the
            // palette holds at least two colours; with one colour left it keeps the removed
            // colour.
            if (_answer.PaletteObj.DefaultBackColor.A == colorBlock1.color.A)
                if (_answer.PaletteObj.DefaultBackColor.R == colorBlock1.color.R)
                    if (_answer.PaletteObj.DefaultBackColor.G == colorBlock1.color.G)
                        if (_answer.PaletteObj.DefaultBackColor.B == colorBlock1.color.B && _answer.PaletteObj.NumOfPaletteColors > 1)
                            _answer.PaletteObj.DefaultBackColor = _answer.PaletteObj.PaletteColors[1];

            _ctrl.UpdatePaletteDisplay();
            SaveOnly();
        }

        #region delegates

        /// <summary>
        /// Matches the colour-change handlers' signature so that they can pass themselves to
        /// BeginInvoke.
        /// </summary>
        private delegate void delPenChange(object sender, ColorChangeEventArgs e);

        #endregion

        /// <summary>
        /// Clicking the working colour opens the colour dialog; Cancel keeps the current colour.
        /// </summary>
        private void colorBlock1_Click(object sender, EventArgs e)
        {
            if (colorDialog1.ShowDialog(this) == DialogResult.OK)
            {
                colorBlock1.color = colorDialog1.Color;
            }
        }

        #region Component Designer generated code

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.btnPaletteRemove = new DevComponents.DotNetBar.ButtonX();
            this.btnAddToPalette = new DevComponents.DotNetBar.ButtonX();
            this.colorBlock1 = new examlib.UserControls.PaintControls.ColorBlock();
            this.chkText = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkFill = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.colorCombControl1 = new DevComponents.DotNetBar.ColorPickers.ColorCombControl();
            this.colorDialog1 = new System.Windows.Forms.ColorDialog();
            this.SuspendLayout();
            // 
            // btnPaletteRemove
            // 
            this.btnPaletteRemove.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnPaletteRemove.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat;
            this.btnPaletteRemove.Location = new System.Drawing.Point(178, 48);
            this.btnPaletteRemove.Name = "btnPaletteRemove";
            this.btnPaletteRemove.Size = new System.Drawing.Size(92, 32);
            this.btnPaletteRemove.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnPaletteRemove.TabIndex = 12;
            this.btnPaletteRemove.Text = "Remove From Palette";
            // 
            // btnAddToPalette
            // 
            this.btnAddToPalette.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnAddToPalette.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat;
            this.btnAddToPalette.Location = new System.Drawing.Point(178, 8);
            this.btnAddToPalette.Name = "btnAddToPalette";
            this.btnAddToPalette.Size = new System.Drawing.Size(92, 32);
            this.btnAddToPalette.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnAddToPalette.TabIndex = 11;
            this.btnAddToPalette.Text = "Add To Palette";
            // 
            // colorBlock1
            // 
            this.colorBlock1.color = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.colorBlock1.Location = new System.Drawing.Point(120, 9);
            this.colorBlock1.Name = "colorBlock1";
            this.colorBlock1.Size = new System.Drawing.Size(50, 70);
            this.colorBlock1.TabIndex = 10;
            this.colorBlock1.Click += new System.EventHandler(this.colorBlock1_Click);
            // 
            // chkText
            // 
            this.chkText.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkText.Location = new System.Drawing.Point(278, 41);
            this.chkText.Name = "chkText";
            this.chkText.Size = new System.Drawing.Size(187, 23);
            this.chkText.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkText.TabIndex = 9;
            this.chkText.Text = "Enable Text";
            // 
            // chkFill
            // 
            this.chkFill.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkFill.Location = new System.Drawing.Point(278, 12);
            this.chkFill.Name = "chkFill";
            this.chkFill.Size = new System.Drawing.Size(187, 23);
            this.chkFill.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkFill.TabIndex = 8;
            this.chkFill.Text = "Enable Fill";
            // 
            // colorCombControl1
            // 
            this.colorCombControl1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.colorCombControl1.Location = new System.Drawing.Point(-86, -9);
            this.colorCombControl1.Name = "colorCombControl1";
            this.colorCombControl1.Size = new System.Drawing.Size(288, 252);
            this.colorCombControl1.TabIndex = 7;
            this.colorCombControl1.Text = "colorCombControl1";
            // 
            // colorDialog1
            // 
            this.colorDialog1.FullOpen = true;
            // 
            // EditPanelColorPicPalette
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.btnPaletteRemove);
            this.Controls.Add(this.btnAddToPalette);
            this.Controls.Add(this.colorBlock1);
            this.Controls.Add(this.chkText);
            this.Controls.Add(this.chkFill);
            this.Controls.Add(this.colorCombControl1);
            this.Name = "EditPanelColorPicPalette";
            this.Size = new System.Drawing.Size(688, 228);
            this.ResumeLayout(false);

        }

        private System.ComponentModel.IContainer components;
        private ButtonX btnPaletteRemove;
        private ButtonX btnAddToPalette;
        private ColorBlock colorBlock1;
        private CheckBoxX chkText;
        private CheckBoxX chkFill;
        private ColorCombControl colorCombControl1;
        private ColorDialog colorDialog1;

        #endregion
    }
}
