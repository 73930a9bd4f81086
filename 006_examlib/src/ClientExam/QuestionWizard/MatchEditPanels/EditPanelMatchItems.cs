/*
 * Lets the user add, name, give images to and delete the items of a match question. Each item
 * appears as a row in the scroll panel: an image button, a text box and a delete button, laid out
 * two rows per column. Each control holds its item's index in its Tag. Edits write straight into
 * the shared Match answer, then recalculate sizes, save and redraw through
 * ThreadedCorrectRecalcSaveRedraw, often queued on the thread pool. Deleting an item drops the
 * correct pairs that use it, moves higher indices down by one and rebuilds every row so the Tags
 * match again.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using ClientExam.Properties;
using ClientExam.QuestionEditors.MatchUI;
using examdata;
using examdata.client.examProperties.answers;
using examlib.UserControls;
using examlib.Usercontrols;
using utils;
using ButtonX = DevComponents.DotNetBar.ButtonX;


namespace ClientExam.QuestionWizard.MatchEditPanels
{
	public class EditPanelMatchItems : EditPanelGenericAddAndScroll
	{
        private Match _answer;
        private EditMatchCtrl _ctrl;
        private System.ComponentModel.IContainer components;
	
		public EditPanelMatchItems(Match answer,EditMatchCtrl ctrl) : base(answer,ctrl)
		{
            _ctrl = ctrl;
			_answer = answer;

			InitializeComponent();

            // Reading Handle forces the window handle to be created before InitControls builds the
            // rows.
            IntPtr hWnd = Handle;
            DoubleBuffered = true;

			btnAdd.Text = ClientShell.getLanguagePhrase("Add Item");

            InitControls();
		}

		public override string blurb()
		{
			return ClientShell.getLanguagePhrase("Add Answers");
		}

		public override string ToolTipBlurb()
		{
			return ClientShell.getLanguagePhrase("Add and Edit Answers");
		}

		public override void controlVisibleChanged()
		{
			if(Visible)
			{
				InfoLabelText(ClientShell.getLanguagePhrase("Add All Answers, and set the words / images for them,") + "\r\n" +
					ClientShell.getLanguagePhrase("Drag each item to desired Location") + Environment.NewLine + 
					ClientShell.getLanguagePhrase("(Hold 'Alt' key to Disable 'Snap To Grid')"));

                _ctrl.ViewOnly(AnswerView.Items);
			}
		}

		protected override void btnAdd_Click(object sender, System.EventArgs e)
		{
            // The new item's index is the current count.
            int idx = _answer.Answers.Count;

			// A new item is allowed while the current count is at most StaticValues.MaxItems.
			if(idx <= StaticValues.MaxItems)
			{
                // The new item is 32x32 at the origin and its text is its index, for example "3".
                // uint.MaxValue is the ImageID used for an item with no image, as removeImage
                // shows.
                var loc = new ItemLocation(_answer.massStore, new Point(0, 0), new Size(32, 32), string.Format("{0}",idx),uint.MaxValue);
				_answer.addAnswer(loc,idx);

				ThreadedCorrectRecalcSaveRedraw(null);
				// Min becomes the larger of the answer's MinSize and the parent's client area in
				// each dimension. Example: MinSize 300x200 and parent 500x150 give 500x200.
				Size Min = _answer.MinSize;
				
				if(_ctrl.Parent != null)
				{
					if(_ctrl.Parent.ClientRectangle.Width > Min.Width)
					{
						Min.Width = _ctrl.Parent.ClientRectangle.Width;
					}
					
					if(_ctrl.Parent.ClientRectangle.Height > Min.Height)
					{
						Min.Height = _ctrl.Parent.ClientRectangle.Height;
					}
				}
				
				// Moves the new item into a position inside Min among the existing items before
				// the answer is saved and drawn.
				DrawingUtils.CorrectItemLocations(loc, _answer.Answers, Min);
				RecalcSaveAndReDrawAnswer();
					
				Control[] controls = AddButton(idx);
				scrollPnl.Controls.AddRange(controls);
				// controls[1] is the text box, so the cursor lands ready to type the item's text.
				controls[1].Focus();
			}
			else
			{
				MessageBox.Show(this,ClientShell.getLanguagePhrase(
					"You have reached the maximum amount of items allowed."),
					ClientShell.getLanguagePhrase("Maximum Items Reached"));
			}
		}

		protected override List<Control> generateControls()
		{
			List<Control> results = new List<Control>();

			int i=0;
			foreach(Item t in _answer.Answers)
			{
				results.AddRange(AddButton(i));
				i++;
			}

			return results;
		}

        /// <summary>
        /// Even indices go on the top row and odd indices 35 px lower; each pair shares a column
        /// 206 px wide. Example: idx 3 gives xOffset 206 and yOffset 35, so the image sits at (214,
        /// 38) plus AutoScrollPosition. AutoScrollPosition is negative when scrolled, which keeps
        /// positions relative to the scrolled content.
        /// </summary>
        public Control[] AddButton(int idx)
		{
			Item ans = _answer.Answers[idx];

			int yOffset = 0;
            int xOffset;

			if(idx%2 == 1)
			{
				yOffset = 35;
			}

			xOffset = (idx/2) * 206;

            var imgbutton = DrawingUtils.createPanelButton(Theme.PanelDefaultBackColor);

			imgbutton.Tag = idx;
			imgbutton.Location = new Point(xOffset + 8 + scrollPnl.AutoScrollPosition.X,yOffset + 3 + scrollPnl.AutoScrollPosition.Y);
			imgbutton.Size = new Size(42,32);

			ContextMenuStrip strip = new ContextMenuStrip();
			ToolStripMenuItem item = new ToolStripMenuItem();
            item.Text = ClientShell.getLanguagePhrase("Remove");
            // The menu item's Tag holds the image button, so removeImage can reach the item index.
            item.Tag = imgbutton;
            item.Click += removeImage;
			strip.Items.AddRange(new ToolStripItem[] {item});
			strip.Size = new System.Drawing.Size(153, 48);
            item.Size = new System.Drawing.Size(152, 22);

			imgbutton.ContextMenuStrip = strip;


            // The image loads on the thread pool. It receives ImageID, the target button and the
            // store as one object array.
            ThreadPool.QueueUserWorkItem(DrawingUtils.SetPanelImageThreaded, new object[] { ans.ImageID, imgbutton, _answer.massStore });
            imgbutton.Click += btnImage_Click;

            var txt = new TextBox
                            {
                                Location = new Point(imgbutton.Right + 3, imgbutton.Top),
                                Size = new System.Drawing.Size(131, 32),
                                Tag = idx,
                                Text = (_answer.Answers[idx]).Text
                            };
			txt.TextChanged += txt_TextChanged;

            var removebutton = new ButtonX {
                ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground,
                Size = new System.Drawing.Size(32, 32),
                Location = new Point(txt.Right + 3, imgbutton.Top),
                Tag = idx,
                Image = Resources.DeleteImage
            };

			removebutton.Click +=btnRemove_Click;

			return new Control[] {imgbutton,txt,removebutton};
		}

        /// <summary>
        /// Clears the item's image by setting ImageID to uint.MaxValue, refreshing the button and
        /// recalculating. Nothing happens if the item already has no image.
        /// </summary>
        private void removeImage(object sender, EventArgs e)
		{
			ToolStripMenuItem item = sender as ToolStripMenuItem;

			if(item != null)
			{   ButtonX button = item.Tag as ButtonX;
			    if (button != null && button.Tag is int)
			    {
			        int idx = (int) button.Tag;

			        if (idx > -1)
			        {
			            Item ans = _answer.Answers[idx];

			            if (ans.ImageID != uint.MaxValue)
			            {
			                ans.ImageID = uint.MaxValue;
			                ThreadPool.QueueUserWorkItem(DrawingUtils.SetPanelImageThreaded,
			                                             new object[] {ans.ImageID, button, _answer.massStore});
			                ThreadPool.QueueUserWorkItem(ThreadedCorrectRecalcSaveRedraw);
			            }
			        }
			    }
			}
		}

		/// <summary>
		/// Each keystroke writes the text into the item and recalculates and redraws at once, on
		/// the UI thread.
		/// </summary>
		private void txt_TextChanged(object sender, EventArgs e)
		{
			TextBox t = sender as TextBox;

			if(t != null && t.Tag is int)
			{
				int idx = (int)t.Tag;

				(_answer.Answers[idx]).Text = t.Text;
				ThreadedCorrectRecalcSaveRedraw(null);
			}
		}

		/// <summary>
		/// Pair positions are collected in ascending order, then reordered by SortBackwardsComparer
		/// before RemoveAt. Removal only hits the intended pairs if the highest position comes
		/// first. Example: deleting item 1 with pairs (0,1) and (2,3) drops (0,1) and renumbers
		/// (2,3) to (1,2).
		/// </summary>
		private void btnRemove_Click(object sender, EventArgs e)
		{
            ButtonX button = sender as ButtonX;

			if(button != null && button.Tag is int)
			{
				int idx = (int)button.Tag;

				//remove answer, recalc correct answers, save answer, redraw answer

				List<int> correctLocs = new List<int>();
				int k=0;
				foreach(Match.MatchPair pair in _answer.CorrectAnswers)
				{
					if(pair.To == idx ||pair.From == idx)
					{
						correctLocs.Add(k);	
					}
					k++;
				}

				correctLocs.Sort(new SortBackwardsComparer());
				foreach(int i in correctLocs)
				{
					_answer.CorrectAnswers.RemoveAt(i);
				}

				foreach(Match.MatchPair pair in _answer.CorrectAnswers)
				{
					if(pair.To > idx)
						pair.To--;
					if(pair.From > idx)
						pair.From--;
				}

				// The item is removed after the pairs are renumbered. InitControls then rebuilds
				// the rows so each Tag matches the new indices.
				_answer.Answers.RemoveAt(idx);

                InitControls();

                ThreadPool.QueueUserWorkItem(ThreadedCorrectRecalcSaveRedraw);	
			}
		}

		/// <summary>
		/// Opens a picker limited to image attachments. On OK, its FileID becomes the item's image
		/// and the button and layout refresh in the background.
		/// </summary>
		private void btnImage_Click(object sender, EventArgs e)
		{
            ButtonX imgbutton = sender as ButtonX;

			if(imgbutton != null && imgbutton.Tag is int)
			{
			    int idx = (int)imgbutton.Tag;
				EditAttachSelectDialog dlg = new EditAttachSelectDialog(this,_answer.massStore,examdata.client.examProperties.AttachmentType.IMAGE);
				// Reading Handle creates the dialog's window before ShowDialog.
				IntPtr hWnd = dlg.Handle;

				if(dlg.ShowDialog() == DialogResult.OK)
				{
                    _answer.Answers[idx].ImageID = dlg.FileID;
                    ThreadPool.QueueUserWorkItem(DrawingUtils.SetPanelImageThreaded, new object[] { _answer.Answers[idx].ImageID, imgbutton, _answer.massStore });
                    ThreadPool.QueueUserWorkItem(ThreadedCorrectRecalcSaveRedraw);
				}
			}
		}

		/// <summary>
		/// Resizes every item to fit the answer's font, then recalculates, saves and redraws. The
		/// object parameter matches WaitCallback, so the method can also be queued on the thread
		/// pool.
		/// </summary>
		private void ThreadedCorrectRecalcSaveRedraw(Object obj)
		{
            DrawingUtils.CorrectSizes(_answer.Answers, null, DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize));

			RecalcSaveAndReDrawAnswer();
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// components is the container InitializeComponent creates, and it is disposed along
			// with the panel.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
			// 
			// EditPanelMatchItems
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		}
		#endregion
    }
}
