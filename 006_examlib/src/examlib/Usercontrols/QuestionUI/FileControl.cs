/*
 * Lists a question's file attachments in a read-only, single-select grid and opens or saves the
 * selected file on double-click. setFiles reads the attachment list on a thread-pool thread, and
 * DisplayAttachments marshals back to the UI thread to fill the grid, one row per attachment with
 * the item in the row's Tag. In edit mode, a right-click selects the row under the pointer and the
 * context menu deletes that attachment from the question, raising refreshDisplay. Handlers are
 * attached once per shown question and detached when the list is cleared or the control is hidden.
 * After filling, the control resizes to fit the grid while keeping its right edge fixed.
 */
using examdata;
using examdata.client.examProperties;
using ClientExam;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

using Image = System.Drawing.Image;
using examlib.Usercontrols;

namespace examlib.UserControls.QuestionUI
{
    public class FileControl : UserControl
    {
        System.ComponentModel.ComponentResourceManager resources;
        /// <summary>
        /// Edit mode controls whether the delete menu is attached, whether right-clicks select
        /// rows, and whether the row tooltip mentions deleting.
        /// </summary>
        bool inEdit;
        /// <summary>
        /// Guards against attaching the grid and menu handlers twice, which would run each action
        /// twice per event.
        /// </summary>
        bool handlerAdded;
        Question _q;

        private System.ComponentModel.IContainer components = null;
        private DataGridViewX dataGridView;
        private PanelEx panelEx1;
        private ButtonX closeBtn;
        private PanelEx DisplayPanel;
        private ContextMenuStrip rightclickMenu;
        private ToolStripMenuItem deleteRow;
        private DataGridViewTextBoxColumn colFileName;
        private DataGridViewTextBoxColumn colFileType;

        public FileControl()
        {
            resources = new System.ComponentModel.ComponentResourceManager(typeof(FileControl));
            InitializeComponent();
            colFileName.HeaderText = ClientShell.getLanguagePhrase("File Attachment");
            colFileType.HeaderText = ClientShell.getLanguagePhrase("File Type");
            this.closeBtn.Text = ClientShell.getLanguagePhrase("Close");
            deleteRow.Text = ClientShell.getLanguagePhrase("Delete Attachment");
            dataGridView.ScrollBars = ScrollBars.Vertical;
            // The context menu is off until setInEdit(true) turns it on.
            dataGridView.ContextMenuStrip = null;
        }

        internal void setInEdit(bool editMode)
        {
            inEdit = editMode;
            if (inEdit) dataGridView.ContextMenuStrip = rightclickMenu;
            else dataGridView.ContextMenuStrip = null;
        }

        public void setFiles(Question q)
        {
            _q = q;
            // A null question empties the grid and detaches the handlers.
            if (q == null)
            {
                clearFileDisplay();
            }
            else
            {
                // Reading the list runs on the thread pool; rows appear later, when
                // DisplayAttachments runs on the UI thread.
                System.Threading.ThreadPool.QueueUserWorkItem(new WaitCallback(getAttachmentsAndDisplay), q);
                if (!handlerAdded)
                {
                    dataGridView.DoubleClick += new EventHandler(dataGridView_DoubleClick);
                    dataGridView.MouseDown += new MouseEventHandler(dataGridView_MouseDown);
                    deleteRow.Click += new EventHandler(deleteRow_Click);
                    handlerAdded = true;
                }
            }
            dataGridView.Update();
            dataGridView.Invalidate();
            dataGridView.Refresh();
        }

        private void getAttachmentsAndDisplay(Object obj)
        {
            Question q = (Question)obj;
            List<AttachmentItem> files = q.questionDetail.getAttachmentlist();
            DisplayAttachments(files);
        }
        private void DisplayAttachments(List<AttachmentItem> files)
        {
            // Called from the thread pool, so it re-posts itself to the UI thread with BeginInvoke
            // before touching the grid.
            if (dataGridView.InvokeRequired)
            {
                this.BeginInvoke(new Action<List<AttachmentItem>>(DisplayAttachments), new object[] { files });
                return;
            }
            dataGridView.Rows.Clear();
            foreach (AttachmentItem file in files)
            {
                DataGridViewRow gridRow = new DataGridViewRow();
                String fileType = "File";
                if (file.AttachType == AttachmentType.IMAGE) fileType = "Image";
                gridRow.CreateCells(dataGridView, file.FileName, ClientShell.getLanguagePhrase(fileType));
                string tt = ClientShell.getLanguagePhrase("Double Click to Open or Save");
                // The delete hint is appended straight onto the open hint, with no separator.
                if (inEdit) tt += ClientShell.getLanguagePhrase("Right Click to delete");
                foreach (DataGridViewCell dgvc in gridRow.Cells)
                {
                    dgvc.ToolTipText = tt;
                }
                dataGridView.Rows.Add(gridRow);
                // The attachment item travels with its row, so the delete and open handlers still
                // find it after the sort below.
                dataGridView.Rows[dataGridView.Rows.Count - 1].Tag = file;
            }

            this.dataGridView.AutoResizeColumns();
            this.dataGridView.Sort(this.colFileName, ListSortDirection.Ascending);
            this.dataGridView.Update();
            this.dataGridView.Invalidate();
            this.dataGridView.Refresh();
            // Called directly so the control resizes to the new rows.
            FileControl_Resize(null, null);
        }

        public event EventHandler refreshDisplay;
        void deleteRow_Click(object sender, EventArgs e)
        {
            if (!inEdit) return;
            DataGridViewSelectedRowCollection selectedRows = dataGridView.SelectedRows;
            for (int i = 0; i < selectedRows.Count; i++)
            {
                AttachmentItem att = selectedRows[i].Tag as AttachmentItem;
                // Removes the first attachment equal to the row's item and raises refreshDisplay
                // once per removal; the grid itself is left for the listener to refresh.
                for (int j = 0; j < _q.questionDetail.getNumOfAttachments(); j++)
                {
                    if (_q.questionDetail.getAttachment(j).Equals(att))
                    {
                        _q.questionDetail.removeAttachment(j);
                        if (refreshDisplay != null)
                        {
                            refreshDisplay(this, EventArgs.Empty);
                        }
                        break;
                    }
                }
            }
        }

        void dataGridView_MouseDown(object sender, MouseEventArgs e)
        {
            if (!inEdit) return;
            if (e.Button == MouseButtons.Right)
            {
                //Select the row on right click
                DataGridView.HitTestInfo hit = dataGridView.HitTest(e.X, e.Y);
                dataGridView.ClearSelection();
                // A right-click outside any row leaves nothing selected, so Delete then does
                // nothing.
                if (hit.RowIndex >= 0) dataGridView.Rows[hit.RowIndex].Selected = true;
            }
        }
        void clearFileDisplay()
        {
            dataGridView.Rows.Clear();
            if (handlerAdded)
            {
                // The removed delegates compare equal to the added ones because they share the
                // same target and method, so these detach the originals.
                dataGridView.DoubleClick -= new EventHandler(dataGridView_DoubleClick);
                dataGridView.MouseDown -= new MouseEventHandler(dataGridView_MouseDown);
                deleteRow.Click -= new EventHandler(deleteRow_Click);
                handlerAdded = false;
            }
        }

        void dataGridView_DoubleClick(object sender, EventArgs e)
        {
            DataGridViewSelectedRowCollection selectedRows = dataGridView.SelectedRows;
            for (int i = 0; i < selectedRows.Count; i++)
            {
                AttachmentItem att = selectedRows[i].Tag as AttachmentItem;
                // Each selected row's attachment is passed to DrawingUtils.RunOrSaveFile;
                // MultiSelect is off, so at most one row is selected.
                DrawingUtils.RunOrSaveFile(this, att);
            }
        }

        void setupAudioVideoDisplay()
        {
            SuspendLayout();
            ResumeLayout();
        }

        private void VideoAudio_VisibleChanged(object sender, EventArgs e)
        {
        }


        private void closeBtn_MouseUp(object sender, MouseEventArgs e)
        {
            closeStreams();
        }

        private void closeStreams()
        {
        }

        public void ControlShutDown()
        {
            // Clearing the rows and detaching the handlers means setFiles must be called again
            // before the grid responds.
            clearFileDisplay();
            closeStreams();
            VideoAudio_VisibleChanged(null, null);
        }

        private void FileControl_VisibleChanged(object sender, EventArgs e)
        {
            // Hiding the control runs the full shutdown.
            if (Visible == false)
            {
                ControlShutDown();
            }
        }



        /// <summary>
        /// Setting Size below raises Resize again; the flag stops that nested call from resizing
        /// once more.
        /// </summary>
        bool ProgramResize = false;   //prevents this control code from being caught in a resize conflict with parent ctrl.
        private void FileControl_Resize(object sender, EventArgs e)
        {
            if (!ProgramResize)
                if (panelEx1.Visible != true)
                {
                    // heightchange is the row-header width plus all visible column widths plus 2;
                    // widthchange is the column-header height plus all visible row heights plus 2.
                    int heightchange = this.dataGridView.RowHeadersWidth + this.dataGridView.Columns.GetColumnsWidth(DataGridViewElementStates.Visible) + 2;
                    int widthchange = this.dataGridView.ColumnHeadersHeight + this.dataGridView.Rows.GetRowsHeight(DataGridViewElementStates.Visible) + 2;
                    ProgramResize = true;
                    int left = 0;
                    // Shifting the location by the width change keeps the right edge fixed; for
                    // example, a width of 233 shrinking to 180 moves the control 53 px right.
                    if (this.Width != heightchange) left = this.Width - heightchange;
                    this.Size = new Size(heightchange, widthchange);
                    this.Location = new Point(this.Location.X + left, this.Location.Y);
                    ProgramResize = false;
                }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            this.dataGridView = new DevComponents.DotNetBar.Controls.DataGridViewX();
            this.rightclickMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.deleteRow = new System.Windows.Forms.ToolStripMenuItem();
            this.panelEx1 = new DevComponents.DotNetBar.PanelEx();
            this.DisplayPanel = new DevComponents.DotNetBar.PanelEx();
            this.closeBtn = new DevComponents.DotNetBar.ButtonX();
            this.colFileName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colFileType = new System.Windows.Forms.DataGridViewTextBoxColumn();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView)).BeginInit();
            this.rightclickMenu.SuspendLayout();
            this.panelEx1.SuspendLayout();
            this.SuspendLayout();
            // 
            // dataGridView
            // 
            this.dataGridView.AllowUserToAddRows = false;
            this.dataGridView.AllowUserToDeleteRows = false;
            this.dataGridView.AllowUserToOrderColumns = true;
            this.dataGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells;
            this.dataGridView.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells;
            this.dataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridView.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.colFileName,
            this.colFileType});
            this.dataGridView.ContextMenuStrip = this.rightclickMenu;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dataGridView.DefaultCellStyle = dataGridViewCellStyle1;
            this.dataGridView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dataGridView.GridColor = System.Drawing.Color.FromArgb(((int)(((byte)(208)))), ((int)(((byte)(215)))), ((int)(((byte)(229)))));
            this.dataGridView.Location = new System.Drawing.Point(0, 0);
            this.dataGridView.MultiSelect = false;
            this.dataGridView.Name = "dataGridView";
            this.dataGridView.ReadOnly = true;
            this.dataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dataGridView.Size = new System.Drawing.Size(233, 139);
            this.dataGridView.TabIndex = 0;
            // 
            // rightclickMenu
            // 
            this.rightclickMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.deleteRow});
            this.rightclickMenu.Name = "rightclickMenu";
            this.rightclickMenu.Size = new System.Drawing.Size(68, 26);
            // 
            // deleteRow
            // 
            this.deleteRow.Name = "deleteRow";
            this.deleteRow.Size = new System.Drawing.Size(67, 22);
            // 
            // panelEx1
            // 
            this.panelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            this.panelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.panelEx1.Controls.Add(this.DisplayPanel);
            this.panelEx1.Controls.Add(this.closeBtn);
            this.panelEx1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelEx1.Location = new System.Drawing.Point(0, 0);
            this.panelEx1.Name = "panelEx1";
            this.panelEx1.Size = new System.Drawing.Size(233, 139);
            this.panelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.panelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.panelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.panelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.panelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.panelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.panelEx1.Style.GradientAngle = 90;
            this.panelEx1.TabIndex = 1;
            this.panelEx1.Text = "panelEx1";
            this.panelEx1.Visible = false;
            this.panelEx1.VisibleChanged += new System.EventHandler(this.VideoAudio_VisibleChanged);
            // 
            // DisplayPanel
            // 
            this.DisplayPanel.CanvasColor = System.Drawing.SystemColors.Control;
            this.DisplayPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.DisplayPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.DisplayPanel.Location = new System.Drawing.Point(0, 0);
            this.DisplayPanel.Name = "DisplayPanel";
            this.DisplayPanel.Size = new System.Drawing.Size(233, 116);
            this.DisplayPanel.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.DisplayPanel.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.DisplayPanel.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.DisplayPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.DisplayPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.DisplayPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.DisplayPanel.Style.GradientAngle = 90;
            this.DisplayPanel.TabIndex = 1;
            this.DisplayPanel.Text = "DisplayPanel";
            // 
            // closeBtn
            // 
            this.closeBtn.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.closeBtn.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.closeBtn.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.closeBtn.Location = new System.Drawing.Point(0, 116);
            this.closeBtn.Name = "closeBtn";
            this.closeBtn.Size = new System.Drawing.Size(233, 23);
            this.closeBtn.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.closeBtn.TabIndex = 0;
            this.closeBtn.Text = "Close";
            this.closeBtn.MouseUp += new System.Windows.Forms.MouseEventHandler(this.closeBtn_MouseUp);
            // 
            // colFileName
            // 
            this.colFileName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells;
            this.colFileName.HeaderText = "File Attachment";
            this.colFileName.Name = "colFileName";
            this.colFileName.ReadOnly = true;
            this.colFileName.Width = 96;
            // 
            // colFileType
            // 
            this.colFileType.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells;
            this.colFileType.HeaderText = "File Type";
            this.colFileType.Name = "colFileType";
            this.colFileType.ReadOnly = true;
            this.colFileType.Width = 69;
            // 
            // FileControl
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Controls.Add(this.panelEx1);
            this.Controls.Add(this.dataGridView);
            this.MinimumSize = new System.Drawing.Size(200, 50);
            this.Name = "FileControl";
            this.Size = new System.Drawing.Size(233, 139);
            this.VisibleChanged += new System.EventHandler(this.FileControl_VisibleChanged);
            this.Resize += new System.EventHandler(this.FileControl_Resize);
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView)).EndInit();
            this.rightclickMenu.ResumeLayout(false);
            this.panelEx1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
