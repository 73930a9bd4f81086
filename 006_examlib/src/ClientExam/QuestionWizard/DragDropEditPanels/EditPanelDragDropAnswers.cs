/*
 * Builds the wizard panel where the answer options of a drag-and-drop question are added, renamed,
 * given images and removed. Each entry of the DragDrop model's Answers list gets a row of three
 * controls (image button, text box, remove button), and each control's Tag carries that entry's
 * ItemLocation so the handlers can edit the model directly. CorrectAnswers entries are found by
 * matching text and image ID, so every text or image edit first rewrites the matching correct
 * answers and only then changes the answer itself. After each change, sizes are recomputed and
 * RecalcSaveAndReDrawAnswer runs, sometimes on a thread-pool thread.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using ClientExam.QuestionEditors.DragDropUI;
using DevComponents.DotNetBar;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.UserControls;
using examlib.Usercontrols;
using DraggableType = examlib.UserControls.Draggable.DraggableType;

#endregion

namespace ClientExam.QuestionWizard.DragDropEditPanels
{
    public class EditPanelDragDropAnswers : EditPanelGenericAddAndScroll
    {
        /// <summary>
        ///     Required designer variable.
        /// </summary>
        private Container components = null;

        /// <summary>
        /// Editor control whose view is switched when this panel shows, and whose parent's client
        /// area bounds where new items are placed.
        /// </summary>
        private readonly EditDragDropCtrl _ctrl;
        /// <summary>
        /// Question model shared with the base panel; every handler reads and writes its Answers
        /// and CorrectAnswers lists.
        /// </summary>
        private readonly DragDrop _answer;

        /// <summary>
        /// The fields are assigned before InitControls runs, because CreateControls and the
        /// handlers read _answer and _ctrl.
        /// </summary>
        public EditPanelDragDropAnswers( DragDrop answer, EditDragDropCtrl ctrl )
            : base( answer, ctrl )
        {
            _answer = answer;
            _ctrl = ctrl;
            InitializeComponent();

            // Reading Handle forces the window handle to be created before the rows are built; the
            // value itself is not used.
            IntPtr v = Handle;
            DoubleBuffered = true;

            btnAdd.Text = ClientShell.getLanguagePhrase( "Add Answer Option" );

            this.InitControls();
        }

        /// <summary>
        /// Runs on a visibility change; only the shown case acts, setting the instructions and
        /// limiting the editor to the answers view.
        /// </summary>
        public override void controlVisibleChanged()
        {
            if ( this.Visible )
            {
                InfoLabelText( ClientShell.getLanguagePhrase( "Add All Possible Answer Options," ) + "\r\n" +
                               ClientShell.getLanguagePhrase( "Drag the Answers (Black Outline) to the desired location." ) + Environment.NewLine + ClientShell.getLanguagePhrase("(Hold 'Alt' key to Disable 'Snap To Grid')"));
                _ctrl.ViewOnly( AnswerView.Answers );
            }
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase( "Add Answers" );
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase( "Add and Edit Answers" );
        }

        protected override void btnAdd_Click( object sender, EventArgs e )
        {
            // targetCount is both the index the new answer takes and the basis of its default
            // caption.
            var targetCount = _answer.Answers.Count;
            // The limit counts answers, locations and storyboard items but not CorrectAnswers.
            if (targetCount + _answer.UserAnswers.Count + _answer.Storyboard.Count <= StaticValues.MaxItems)
            {
                // A new answer starts at the origin with the minimum size and the caption "Answer
                // N", so with two answers already present it becomes "Answer 3"; uint.MaxValue as
                // ImageID is the no-image marker used throughout this class.
                var il = new ItemLocation(_answer.massStore, new Point(0, 0), StaticValues.ItemMinSize, String.Format("{0} {1}", ClientShell.getLanguagePhrase("Answer"), targetCount + 1), uint.MaxValue);
                _answer.addAnswer(il, targetCount);
                // Called directly rather than queued, so sizes are settled before the new item is
                // placed below.
                ThreadCorrectSizesRecalcSaveRedraw(null);

                // Every kind of item goes into the list so the new item is placed with regard to
                // all of them.
                List<ItemLocation> all = new List<ItemLocation>( _answer.Answers );
                all.AddRange( _answer.UserAnswers );
                all.AddRange(_answer.CorrectAnswers);
                all.AddRange( _answer.Storyboard );
                // The placement area is MinSize widened or heightened separately to the parent's
                // client area; MinSize 400x300 with a 600x200 parent gives 600x300.
                Size size = _answer.MinSize;
                if(_ctrl.Parent != null)
                {
                    if(_ctrl.Parent.ClientRectangle.Width > size.Width)
                    {
                        size.Width = _ctrl.Parent.ClientRectangle.Width;
                    }
                    if(_ctrl.Parent.ClientRectangle.Height > size.Height)
                    {
                        size.Height = _ctrl.Parent.ClientRectangle.Height;
                    }
                }
                DrawingUtils.CorrectItemLocations( il, all, size );

                RecalcSaveAndReDrawAnswer();

                // Final step... visual repersentation!
                Control[] newControls = CreateControls( targetCount );
                scrollPnl.Controls.AddRange( newControls );
                // Index 1 of a row is the text box, so the caption is ready to type into at once.
                newControls[1].Focus();
            }
            else
            {
                MessageBox.Show( this, ClientShell.getLanguagePhrase( "You have reached the maximum amount of items allowed." ), ClientShell.getLanguagePhrase( "Maximum Items Reached" ) );
                return;
            }
        }

        /// <summary>
        /// Builds one row per answer in list order, so each row index equals the answer's position
        /// in Answers, which CreateControls needs.
        /// </summary>
        protected override List<Control> generateControls()
        {
            List<Control> controls = new List<Control>();

            int iListIndex = 0;

            foreach ( ItemLocation answer in _answer.Answers )
            {
                Control[] newControl = CreateControls( iListIndex );
                controls.AddRange( newControl );

                iListIndex++;
            }
            return controls;
        }

        /// <summary>
        /// Rows alternate between two lines: odd indices drop 35 px, and each pair shares a column
        /// 206 px wide; index 3 gives x 214 and y 38 before scrolling. AutoScrollPosition is added
        /// so the row lands correctly when the panel is already scrolled.
        /// </summary>
        private Control[] CreateControls( int iListIndex )
        {
            ItemLocation il = _answer.Answers[iListIndex];

            #region The Answer Image!!

            DevComponents.DotNetBar.ButtonX btn = DrawingUtils.createPanelButton( Theme.PanelDefaultBackColor );

            btn.Name = "btnImage" + iListIndex.ToString();
            int startY = 0;
            int xPos = 0;
            if ( iListIndex % 2 == 1 ) // second column drop to second line
                startY += 35;
            xPos = ( iListIndex / 2 ) * 206;
            btn.Location = new Point( xPos + 8 + scrollPnl.AutoScrollPosition.X, startY + 3 + scrollPnl.AutoScrollPosition.Y );
            btn.Size = new Size( 42, 32 ); // resize after uploading image
            btn.TabStop = false;
            // Handlers read element 0 of this array to reach the ItemLocation; the item itself is
            // kept, not its index.
            btn.Tag = new Object[] { il, DraggableType.ANSWER }; // keep the main location index

            // Right Click menu to allow file removal
            ContextMenuStrip rightClickMenu = new ContextMenuStrip();

            ToolStripMenuItem removeImage = new ToolStripMenuItem();
            rightClickMenu.Items.AddRange( new ToolStripItem[] { removeImage } );
            rightClickMenu.Size = new Size( 153, 48 );
            // Hides the menu as soon as the pointer leaves it.
            rightClickMenu.MouseLeave += new EventHandler( rightClickMenu_MouseLeave );
            // 
            // removeImage
            // 
            removeImage.Size = new Size( 152, 22 );
            removeImage.Text = ClientShell.getLanguagePhrase( "Remove" );
            // The menu item keeps the button so its handler can find the button and, through its
            // Tag, the answer.
            removeImage.Tag = btn;
            removeImage.Click += new EventHandler( removeImage_Click );

            btn.ContextMenuStrip = rightClickMenu;
            // Right Click menu to allow file removal

            ThreadPool.QueueUserWorkItem( DrawingUtils.SetPanelImageThreaded, new object[] { il.ImageID, btn, il.MassStore } );

            TextBox txt = new TextBox();
            txt.Name = "txt" + iListIndex.ToString();
            txt.Location = new Point( btn.Right + 3, btn.Top );
            txt.Size = new Size( 128, 32 );
            txt.Text = il.Text;
            txt.Tag = new Object[] { il, DraggableType.ANSWER };
            // Edits are written to the model only when focus leaves the box, not on each
            // keystroke.
            txt.LostFocus += new EventHandler( txt_LostFocus );
            txt.DoubleClick += new EventHandler( txt_DoubleClick );
            txt.KeyDown += new KeyEventHandler( txt_KeyDown );

            btn.Click += new EventHandler( btnImage_Click );

            ButtonX btnRem = new ButtonX();
            btnRem.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat;
            btnRem.Name = "rem" + iListIndex.ToString();
            btnRem.Tag = new Object[] { il, DraggableType.ANSWER };
            btnRem.Location = new Point( txt.Right + 3, btn.Top );
            btnRem.Size = new Size( 32, 32 );
            btnRem.TabStop = false;
            btnRem.Image = Properties.Resources.DeleteImage;
            btnRem.Click += new EventHandler( btnRemove_Click );

            // add the controls!
            return new Control[] { btn, txt, btnRem };
            #endregion
        }

        private void rightClickMenu_MouseLeave( object sender, EventArgs e )
        {
            ( ( ContextMenuStrip )sender ).Hide();
        }

        /// <summary>
        /// Acts only when the answer has an image; otherwise nothing changes.
        /// </summary>
        private void removeImage_Click( object sender, EventArgs e )
        {
            ToolStripMenuItem tsMenuItem = sender as ToolStripMenuItem;
            if ( tsMenuItem != null )
            {
                ButtonX btn = tsMenuItem.Tag as ButtonX;
                if ( btn != null )
                {
                    ItemLocation il = null;
                    if ( btn.Tag != null )
                        il = ( ( Object[] )btn.Tag )[0] as ItemLocation;
                    if ( il != null && il.ImageID != uint.MaxValue)
                    {
                        // Correct answers are cleared while il.ImageID still holds the old ID;
                        // clearing il first would make the loop match correct answers that have no
                        // image.
                        foreach (var correct in _answer.CorrectAnswers)
                        {
                            if (correct.ImageID == il.ImageID)
                            {
                                correct.ImageID = uint.MaxValue;
                            }
                        }
                        il.ImageID = uint.MaxValue;
                        btn.Text = ClientShell.getLanguagePhrase("Add Image");
                        btn.Image = null;
                        // The redraw is queued on the thread pool instead of running inside the
                        // menu click.
                        ThreadPool.QueueUserWorkItem(ThreadCorrectSizesRecalcSaveRedraw);
                    }
                }
            }
        }

        private void txt_DoubleClick( object sender, EventArgs e )
        {
            TextBox txt = sender as TextBox;
            if ( txt != null )
            {
                txt.SelectAll();
            }
        }

        private void btnRemove_Click( object sender, EventArgs e )
        {
            ButtonX btn = sender as ButtonX;
            if ( btn != null && btn.Tag != null )
            {
                ItemLocation il = ( ( Object[] )btn.Tag )[0] as ItemLocation;
                removeAnswerItem(il);
            }
        }

        /// <summary>
        /// Removes the first answer whose Location equals the given item's, then the correct
        /// answers that share its text and image ID; when no location matches, only the correct
        /// answers are touched.
        /// </summary>
        internal void removeAnswerItem(ItemLocation il)
        {
            int iRem = -1;
            for (var i = 0; i < ((DragDrop)_answer).Answers.Count; i++)
            {
                if (((DragDrop)_answer).Answers[i].Location == il.Location)
                {
                    iRem = i;
                    break;
                }
            }
            if (iRem > -1)
            {
                ((DragDrop)_answer).Answers.RemoveAt(iRem);
            }

            // also remove it form the correct answer section!!
            List<int> inds = new List<int>();
            for (int i = 0; i < _answer.CorrectAnswers.Count; i++)
            {
                if (((Item)_answer.CorrectAnswers[i]).Text == ((Item)il).Text && ((Item)_answer.CorrectAnswers[i]).ImageID == ((Item)il).ImageID)
                {
                    // An answer with neither text nor image removes no correct answers, so empty
                    // entries are not wiped out together.
                    if (!string.IsNullOrEmpty(il.Text) || il.ImageID != uint.MaxValue)
                    {
                        inds.Add(i); 
                    }
                }
            }

            if (inds.Count > 0)
            {
                // Removing from the highest index down keeps earlier indices valid; for indices 1
                // and 3, 3 is removed before 1.
                for (int i = inds.Count - 1; i >= 0; i--)
                {
                    _answer.CorrectAnswers.RemoveAt(inds[i]);
                }
            }

            RecalcSaveAndReDrawAnswer();

            // Rebuilds the rows from the updated Answers list, so row indices and names match the
            // list again.
            InitControls();
        }

        private void txt_KeyDown( object sender, KeyEventArgs e )
        {
            // Shared command-key handling runs before the Return check.
            DrawingUtils.handleCmdKeys( sender, e );
            if ( e.KeyCode == Keys.Return )
            {
                TextBox txt = sender as TextBox;
                if ( txt != null )
                {
                    // Moving focus to the parent raises LostFocus on the box, which writes the
                    // text to the model.
                    txt.Parent.Focus();
                }
            }
        }

        private void txt_LostFocus( object sender, EventArgs e )
        {
            TextBox txt = sender as TextBox;
            if ( txt != null && txt.Tag != null )
            {
                ItemLocation il = ( ( Object[] )txt.Tag )[0] as ItemLocation;
                // Nothing happens when the text is unchanged, which avoids a needless redraw.
                if ( il != null && ( ( Item )il ).Text != txt.Text )
                {
                    // Matching uses the answer's old text and image, so correct answers must be
                    // renamed before il.Text changes.
                    for (int i = 0; i < _answer.CorrectAnswers.Count; i++)
                    {
                        var cA = _answer.CorrectAnswers[i];
                        if (((Item)cA).Text == ((Item)il).Text && ((Item)cA).ImageID == ((Item)il).ImageID)
                        {
                            ((Item)cA).Text = txt.Text;
                        }
                    }
                    
                    ( ( Item )il ).Text = txt.Text;
                    ThreadPool.QueueUserWorkItem(ThreadCorrectSizesRecalcSaveRedraw);
                }
            }
        }

        private void btnImage_Click( object sender, EventArgs e )
        {
            ButtonX btn = sender as ButtonX;
            if ( btn != null )
            {
                ItemLocation il = null;
                if ( btn.Tag != null )
                {
                    il = ( ( Object[] )btn.Tag )[0] as ItemLocation;
                    if ( il != null )
                    {
                        EditAttachSelectDialog dlg = new EditAttachSelectDialog( this, _answer.massStore, AttachmentType.IMAGE );
                        // Reading Handle creates the dialog's window before ShowDialog; the value
                        // is not used.
                        IntPtr v = dlg.Handle;

                        // Nothing changes if the dialog is cancelled or returns the image the
                        // answer already has.
                        if ( dlg.ShowDialog( this ) == DialogResult.OK && il.ImageID != dlg.FileID )
                        {
                            foreach (var correctAnswer in _answer.CorrectAnswers)
                            {
                                // A correct answer without an image is matched by text; one with
                                // an image is matched by the answer's old image ID.
                                if (correctAnswer.ImageID == uint.MaxValue)
                                {
                                    if (correctAnswer.Text == ((Item)il).Text)
                                    {
                                        correctAnswer.ImageID = dlg.FileID;
                                    }
                                }
                                else if (correctAnswer.ImageID == il.ImageID)
                                {
                                    correctAnswer.ImageID = dlg.FileID;
                                }
                            }
                            // Set only after the loop, because the loop compares against the old
                            // ID.
                            il.ImageID = dlg.FileID;
                            btn.Text = "";
                            ThreadPool.QueueUserWorkItem( DrawingUtils.SetPanelImageThreaded, new object[] { il.ImageID, btn, il.MassStore } );
                            ThreadPool.QueueUserWorkItem(ThreadCorrectSizesRecalcSaveRedraw);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// The ignored parameter fits the thread-pool callback shape, so this runs both queued and
        /// directly with null; sizes are recomputed in the question's font for answers, locations
        /// and correct answers, but not storyboard items.
        /// </summary>
        private void ThreadCorrectSizesRecalcSaveRedraw( object obj )
        {
            List<ItemLocation> locs = new List<ItemLocation>( _answer.Answers );
            locs.AddRange( ( ( DragDrop )_answer ).UserAnswers );
            locs.AddRange( ( ( DragDrop )_answer ).CorrectAnswers );
            DrawingUtils.CorrectSizes( locs, null, DrawingUtils.getFontFromNameAndSize( _answer.FontFamily, _answer.FontSize ) );
            RecalcSaveAndReDrawAnswer();
        }

        #region Component Designer generated code

        /// <summary>
        ///     Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            // Only the designer container is disposed here; everything else is left to the base
            // class.
            if ( disposing && components != null )
            {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        #endregion

        /// <summary>
        /// Creates the designer container and sets font-based scaling; the rows are built by
        /// InitControls instead.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            // 
            // EditPanelDragDropAnswers
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        }

        // end class EditPanelDragDropAnswers
    }
}
