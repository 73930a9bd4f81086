/*
 * Wizard panel for the step where result locations, kept in the model's UserAnswers list, are
 * added and removed. The Add button appends an empty ItemLocation, resizes all items, places the
 * new one inside the editor's visible area and redraws. No rows are listed in the panel itself.
 * Removing a location also drops the correct answers placed at that same Location.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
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
    public class EditPanelDragDropLocations : EditPanelGenericAddAndScroll
    {
        private System.ComponentModel.IContainer components = null;
        private EditDragDropCtrl _ctrl;
        private DragDrop _answer;

        public EditPanelDragDropLocations( DragDrop answer, EditDragDropCtrl ctrl  )
            : base( answer, ctrl )
        {
            _answer = answer;
            _ctrl = ctrl;
            InitializeComponent();

            // Reading Handle forces the window handle to be created; the value is not used.
            IntPtr v = Handle;
            DoubleBuffered = true;

            btnAdd.Text = ClientShell.getLanguagePhrase( "Add Answer Location" );

            InitControls();
        }

        public override String blurb()
        {
            return ClientShell.getLanguagePhrase( "Locations" );
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase( "Result Locations" );
        }

        /// <summary>
        /// Only the shown case acts: it sets the instructions and limits the editor to the
        /// locations view.
        /// </summary>
        public override void controlVisibleChanged()
        {
            if ( this.Visible )
            {
                InfoLabelText( ClientShell.getLanguagePhrase( "Add Result Locations," ) + "\r\n" +
                               ClientShell.getLanguagePhrase( "Drag the Answer Locations (Coloured Outlines) to the desired location." ) + Environment.NewLine + ClientShell.getLanguagePhrase("(Hold 'Alt' key to Disable 'Snap To Grid')"));
                _ctrl.ViewOnly( AnswerView.Locations );
            }
        }

        protected override void btnAdd_Click( object sender, EventArgs e )
        {
            // The limit counts locations, answers and storyboard items but not CorrectAnswers.
            if ( _answer.UserAnswers.Count + _answer.Answers.Count + _answer.Storyboard.Count <= StaticValues.MaxItems )
            {
                // A location starts at the origin with the minimum size, no text and the no-image
                // marker uint.MaxValue.
                ItemLocation il = new ItemLocation(_answer.massStore, new Point(0, 0), StaticValues.ItemMinSize, null, uint.MaxValue);
                _answer.addUserAnswer (il);

                // Called directly, not queued, so sizes are settled before the new location is
                // placed.
                ThreadCorrectSizesRecalcSaveRedraw(null);
                // All kinds of items are collected so the new location is placed with regard to
                // every one of them.
                List<ItemLocation> all = new List<ItemLocation>(_answer.Answers);
                all.AddRange(_answer.UserAnswers);
                all.AddRange(_answer.CorrectAnswers);
                all.AddRange(_answer.Storyboard);
                // The placement area is MinSize widened or heightened separately to the parent's
                // client area; MinSize 400x300 with a 600x200 parent gives 600x300.
                Size size = _answer.MinSize;
                if (_ctrl.Parent != null)
                {
                    if (_ctrl.Parent.ClientRectangle.Width > size.Width)
                    {
                        size.Width = _ctrl.Parent.ClientRectangle.Width;
                    }
                    if (_ctrl.Parent.ClientRectangle.Height > size.Height)
                    {
                        size.Height = _ctrl.Parent.ClientRectangle.Height;
                    }
                }
                DrawingUtils.CorrectItemLocations(il, all, size);

                RecalcSaveAndReDrawAnswer();
            }
            else
            {
                MessageBox.Show( this, ClientShell.getLanguagePhrase( "You have reached the maximum amount of items allowed." ), ClientShell.getLanguagePhrase( "Maximum Items Reached" ) );
                return;
            }
        }

        /// <summary>
        /// Returns no controls, so the panel lists no per-location rows.
        /// </summary>
        protected override List<Control> generateControls()
        {
            return new List<Control>();
        }

        private Control[] CreateControls( int iListIndex )
        {
            ItemLocation il = _answer.UserAnswers[iListIndex];
            int startY = 0;
            int xPos = 0;
            if ( iListIndex % 2 == 1 ) // second column drop to second line
                startY += 35;
            xPos = ( iListIndex / 2 ) * 107;

            LabelX lx = new LabelX();
            lx.Location = new Point( xPos + 8 + scrollPnl.AutoScrollPosition.X, startY + 3 + scrollPnl.AutoScrollPosition.Y );
            lx.Size = new Size( 64, 32 );
            lx.ForeColor = DrawingUtils.getSelectionColors( iListIndex );
            lx.Text = ClientShell.getLanguagePhrase( "Answer" );

            ButtonX btnRem = new ButtonX();
            btnRem.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat;
            btnRem.Name = "rem" + iListIndex.ToString();
            btnRem.Tag = new Object[] { il, DraggableType.USER };
            btnRem.Location = new Point( lx.Right + 3, lx.Top );
            btnRem.Size = new Size( 32, 32 );
            btnRem.Image = Properties.Resources.DeleteImage;
            btnRem.Click += new EventHandler( btnRemove_Click );

            // add the controls!
            return new Control[] { lx, btnRem };
        }

        private void btnRemove_Click( object sender, EventArgs e )
        {
            ButtonX btn = sender as ButtonX;
            if ( btn != null && btn.Tag != null )
            {
                ItemLocation il = ( ( Object[] )btn.Tag )[0] as ItemLocation;
                removeLocationItem(il);
            }
        }

        /// <summary>
        /// Removes the first location whose Location equals the given item's; when none matches,
        /// only the correct answers are touched.
        /// </summary>
        internal void removeLocationItem(ItemLocation il)
        {
            int iRem = -1;
            for (var i = 0; i < ((DragDrop)_answer).UserAnswers.Count; i++)
            {
                if (((DragDrop)_answer).UserAnswers[i].Location == il.Location)
                {
                    iRem = i;
                    break;
                }
            }
            if (iRem > -1)
            {
                ((DragDrop)_answer).UserAnswers.RemoveAt(iRem);
            }

            // also remove it form the correct answer section!!
            List<int> inds = new List<int>();
            // Unlike the answers panel, correct answers are matched by position, since a correct
            // answer sits on the location it belongs to.
            for (int i = 0; i < _answer.CorrectAnswers.Count; i++)
            {
                if (_answer.CorrectAnswers[i].Location == il.Location)
                {
                    inds.Add(i);

                }
            }
            if (inds.Count > 0)
            {
                // Removing from the highest index down keeps the stored indices valid; for indices
                // 0 and 2, 2 goes first.
                for (int i = inds.Count - 1; i >= 0; i--)
                {
                    _answer.CorrectAnswers.RemoveAt(inds[i]);
                }
            }

            RecalcSaveAndReDrawAnswer();

            // Rebuilds the panel's controls after the lists change.
            InitControls();
        }
        /// <summary>
        /// The ignored parameter fits the thread-pool callback shape; sizes are recomputed in the
        /// question's font for answers, locations and correct answers, but not storyboard items.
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
        /// Creates the designer container and sets font-based scaling.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            // 
            // EditPanelDragDropLocations
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        }

        // end class EditPanelDragDropLocations
    }
}
