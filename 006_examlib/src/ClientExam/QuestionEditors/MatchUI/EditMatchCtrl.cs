/*
 * Editor version of a match-question control. It routes mouse input according to the active edit
 * panel. In correct-answer mode it passes input to the base class's link handling. In items mode
 * it drags item pictures, snaps them to their neighbours and rejects drops that overlap another
 * picture. A completed move or link change is written into the Match answer and saved through
 * updateMeInStore, and drawn arrows are rebuilt from the answer's stored correct pairs.
 */
using examdata.client.examProperties.answers;
using examlib.UserControls;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using utils;
using examlib.UserControls.MatchUI;
using examlib.Usercontrols;
using ClientExam.QuestionWizard.MatchEditPanels;
using ClientExam.QuestionWizard;
using examdata;

namespace ClientExam.QuestionEditors.MatchUI
{
	public class EditMatchCtrl : MatchControl, IEditMode
	{
		/// <summary>
		/// True while item pictures may be dragged; set only by ViewOnly and never true together
		/// with EditCorrect.
		/// </summary>
		private bool EditItems;
		/// <summary>
		/// True while links between items are edited; enables the base class's background painting,
		/// mouse handling and the Clear button.
		/// </summary>
		private bool EditCorrect;
		private bool dragging;
		private PictureBox _picDragging;
		private IContainer components;
		/// <summary>
		/// Mouse position at mouse-down; each move offsets the picture by the mouse's distance from
		/// this point, which is not updated during the drag.
		/// </summary>
		private Point _PreviousLocation = new Point(-1, -1);
		/// <summary>
		/// Picture location at mouse-down, restored when a drop would overlap another picture.
		/// </summary>
		private Point _OriginalLocation = new Point(-1, -1);
		/// <summary>
		/// Copy of answerRenderings taken at mouse-down; snapping and the overlap test both iterate
		/// it.
		/// </summary>
		private List<PictureBox> listPicBoxes = new List<PictureBox>();

		public EditMatchCtrl()
		{
			InitializeComponent();
			// Reading Handle forces the window handle to be created during construction.
			var h = this.Handle;
			this.VisibleChanged += EditMatchCtrl_VisibleChanged;
		}

		private void EditMatchCtrl_VisibleChanged(object sender, EventArgs e)
		{
			if (Visible && Parent != null)
			{
				Parent.SizeChanged += Parent_SizeChanged;
			}
		}

		private void Parent_SizeChanged(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// Returns the items panel, the correct-answer panel and the background-image panel, in
		/// that order; the correct-answer panel is set up through init instead of its constructor.
		/// </summary>
		SuperEditPanel[] IEditMode.GetEditPanels()
		{
			EditPanelMatchCorrect answers = new EditPanelMatchCorrect();
			answers.init(_answer, this);
			List<SuperEditPanel> list = new List<SuperEditPanel>();
			list.Add(new EditPanelMatchItems(_answer, this));
			list.Add(answers);
			list.Add(new EditPanelGenericBackImg (_answer, this));
			return list.ToArray();
		}

		public override void showPanelForBackground()
		{
			// While the background panel is shown, neither items nor links can be edited.
			ViewOnly(AnswerView.None);
		}

		internal void ViewOnly(AnswerView val)
		{
			// Both flags are cleared first, so any value other than Items or Correct, such as
			// None, leaves both modes off before Display redraws.
			EditCorrect = false;
			EditItems = false;
			switch (val)
			{
				case AnswerView.Items:
					EditItems = true;
					break;
				case AnswerView.Correct:
					EditCorrect = true;
					break;
			}
			Display();
		}

		protected override void backgroundPanel_Paint(object sender, PaintEventArgs e)
		{
			// Base background painting runs only in correct-answer mode and is skipped otherwise.
			if (EditCorrect)
			{
				base.backgroundPanel_Paint(sender, e);
			}
		}

		protected override void setQuestionToDisplay(examdata.client.examProperties.Question value)
		{
			// Null questions and non-Match answers are ignored, leaving the previous _question and
			// _answer in place.
			if (value != null && value.answerDetail is Match)
			{
				_question = value;
				_answer = (Match)_question.answerDetail;
			}
		}

		protected override void DisplayControl()
		{
			base.DisplayControl();
			btnClear.Enabled = EditCorrect;
		}

		public override void calcMinSize()
		{
			// Starts from StaticValues.MatchMinSize, grows to the background image when one is set
			// (ID not uint.MaxValue), grows to cover each item's far corner, then adds 40 to the
			// height. Example: minimum 300x200 and an item at (250,180) of size 100x50 give
			// 350x230, stored as 350x270.
			if (_question != null)
			{
				Size minSize = StaticValues.MatchMinSize;
				if (_answer.getBackgroundImageID() != uint.MaxValue)
				{
					if (_answer.getBackgroundImage().Size.Width > minSize.Width)
					{
						minSize.Width = _answer.getBackgroundImage().Size.Width;
					}
					if (_answer.getBackgroundImage().Size.Height > minSize.Height)
					{
						minSize.Height = _answer.getBackgroundImage().Size.Height;
					}
				}
				foreach (ItemLocation p in _answer.Answers)
				{
					if (p.Location.X + p.Width > minSize.Width)
					{
						minSize.Width = p.Location.X + p.Width;
					}
					if (p.Location.Y + p.Height > minSize.Height)
					{
						minSize.Height = p.Location.Y + p.Height;
					}
				}
				minSize.Height += 40;
				_answer.MinSize = minSize;
			}
		}

		//---------- Handlers for drag and drop 
		protected override void backgroundPanel_MouseUp(object sender, MouseEventArgs e)
		{
			if (EditCorrect)
			{
				base.backgroundPanel_MouseUp(sender, e);
			}
		}

		protected override void GeneralMouseUp(object sender, MouseEventArgs e)
		{
			if (EditCorrect)
			{
				base.GeneralMouseUp(sender, e);
			}
			if (EditItems)
			{
				if (dragging)
				{
					if (dragging && _picDragging != null && _picDragging.Tag is int)
					{
						// Turns AutoSize back off; GeneralMouseDown turns it on when the drag
						// starts.
						AutoSize = false;
						bool overlapsSomething = false;
						// Holding Alt skips the overlap test, so a picture can be dropped on top
						// of others.
						if ((Control.ModifierKeys & Keys.Alt) == 0)
						{
							foreach (PictureBox p in listPicBoxes)
							{
								// The dragged picture is itself in listPicBoxes, so it must be
								// excluded or it would always overlap itself.
								if (_picDragging.Bounds.IntersectsWith(p.Bounds) && p != _picDragging)
								{
									overlapsSomething = true;
									break;
								}
							}
						}
						if (overlapsSomething)
						{
							//put it back -- can't overlap
							_picDragging.Location = _OriginalLocation;
						}
						else
						{
							// Tag holds the item's index in _answer.Answers; the new location is
							// stored there, then the size is recomputed, the control redrawn and
							// the answer saved.
							_answer.Answers[(int)_picDragging.Tag].Location = _picDragging.Location;
							calcMinSize();
							Display();
							ItemUpdate();
						}
						dragging = false;
						_picDragging = null;
					}
				}
			}
		}

		protected override void GeneralMouseMove(object sender, MouseEventArgs e)
		{
			if (EditCorrect)
			{
				base.GeneralMouseMove(sender, e);
			}
			if (EditItems)
			{
				if (dragging)
				{
					// Moves the picture by the mouse delta from the press point, then snaps it
					// unless Alt is held.
					Point point = _picDragging.Location;
					point.Offset(e.Location.X - _PreviousLocation.X, e.Location.Y - _PreviousLocation.Y);

					if ((Control.ModifierKeys & Keys.Alt) == 0)
					{
						foreach (PictureBox p in listPicBoxes)
						{
							if (_picDragging != p)
							{
								// For each other picture, eight checks run in order: left to left,
								// top to top, left to p's right, top to p's bottom, then the
								// dragged picture's right to p's left, bottom to p's top, right to
								// p's right and bottom to p's bottom. A later match overrides an
								// earlier one. Each window is open on both sides: with an
								// allowance of 5 and p.X 100, X 97 snaps to 100 but X 95 does not.
								int min = p.Location.X - StaticValues.snapToGridAllowance;
								int max = p.Location.X + StaticValues.snapToGridAllowance;
								if (point.X > min && point.X < max)
								{
									point.X = p.Location.X;
								}
								min = p.Location.Y - StaticValues.snapToGridAllowance;
								max = p.Location.Y + StaticValues.snapToGridAllowance;
								if (point.Y > min && point.Y < max)
								{
									point.Y = p.Location.Y;
								}
								min = p.Location.X + p.Size.Width - StaticValues.snapToGridAllowance;
								max = p.Location.X + p.Size.Width + StaticValues.snapToGridAllowance;
								if (point.X > min && point.X < max)
								{
									point.X = p.Location.X + p.Size.Width;
								}
								min = p.Location.Y + p.Size.Height - StaticValues.snapToGridAllowance;
								max = p.Location.Y + p.Size.Height + StaticValues.snapToGridAllowance;
								if (point.Y > min && point.Y < max)
								{
									point.Y = p.Location.Y + p.Size.Height;
								}

								min = p.Location.X - StaticValues.snapToGridAllowance;
								max = p.Location.X + StaticValues.snapToGridAllowance;
								if (point.X + _picDragging.Size.Width > min)
								{
									if (point.X + _picDragging.Size.Width < max)
									{
										point.X = p.Location.X - _picDragging.Size.Width;
									}
								}
								min = p.Location.Y - StaticValues.snapToGridAllowance;
								max = p.Location.Y + StaticValues.snapToGridAllowance;
								if (point.Y + +_picDragging.Size.Height > min)
								{
									if (point.Y + +_picDragging.Size.Height < max)
									{
										point.Y = p.Location.Y - _picDragging.Size.Height;
									}
								}
								min = p.Location.X + p.Size.Width - StaticValues.snapToGridAllowance;
								max = p.Location.X + p.Size.Width + StaticValues.snapToGridAllowance;
								if (point.X + _picDragging.Size.Width > min)
								{
									if (point.X + _picDragging.Size.Width < max)
									{
										point.X = p.Location.X + p.Size.Width - _picDragging.Size.Width;
									}
								}
								min = p.Location.Y + p.Size.Height - StaticValues.snapToGridAllowance;
								max = p.Location.Y + p.Size.Height + StaticValues.snapToGridAllowance;
								if (point.Y + _picDragging.Size.Height > min)
								{
									if (point.Y + _picDragging.Size.Height < max)
									{
										point.Y = p.Location.Y + p.Size.Height - _picDragging.Size.Height;
									}
								}
							}
						}
					}
					// The snapped point is passed through DrawingUtils.ValidateLocation before it
					// is applied, and BringToFront keeps the dragged picture drawn above the
					// others.
					point = DrawingUtils.ValidateLocation(point, _picDragging);
					_picDragging.Location = point;
					_picDragging.BringToFront();
				}
			}
		}


		protected override void GeneralMouseDown(object sender, MouseEventArgs e)
		{
			if (EditCorrect)
			{
				base.GeneralMouseDown(sender, e);
			}
			if (EditItems)
			{
				// dragging is set even when the sender is not a PictureBox; in that case no
				// snapshot or start positions are taken.
				dragging = true;
				PictureBox pic;
				pic = sender as PictureBox;
				_picDragging = pic;
				if (pic != null)
				{
					_PreviousLocation = e.Location;
					_OriginalLocation = pic.Location;
					listPicBoxes.Clear();
					// The renderings are copied at press time, so moves and the drop test compare
					// against the pictures that existed when the drag began.
					listPicBoxes.AddRange(answerRenderings);
					this.AutoSize = true;
				}
			}
		}

		//----------------------- correct/wrong required stuff
		protected override void addLink(PictureBox from, PictureBox to, bool redefine)
		{
			// Endpoints depend on the pictures' relative position. If one picture is wholly left
			// of the other, the line runs from its right-middle to the other's left-middle. If one
			// is wholly above, it runs from its bottom-middle to the other's top-middle.
			// Overlapping pictures fall back to comparing X, then Y. Example: from at (10,10)
			// 50x20 and to at (100,40) 40x20 give (60,20) to (100,50).
			int fromX = 0;
			int fromY = 0;
			int toX = 0;
			int toY = 0;
			if (from.Location.X + from.Width < to.Location.X)
			{
				fromX = from.Location.X + from.Width;
				fromY = from.Location.Y + from.Height / 2;
				toX = to.Location.X;
				toY = to.Location.Y + to.Height / 2;
			}
			else if (from.Location.X > to.Location.X + to.Width)
			{
				fromX = to.Location.X + to.Width;
				fromY = to.Location.Y + to.Height / 2;
				toX = from.Location.X;
				toY = from.Location.Y + from.Height / 2;
			}
			else if (from.Location.Y + from.Height < to.Location.Y)
			{
				fromX = from.Location.X + from.Width / 2;
				fromY = from.Location.Y + from.Height;
				toX = to.Location.X + to.Width / 2;
				toY = to.Location.Y;
			}
			else if (from.Location.Y > to.Location.Y + to.Height)
			{
				fromX = to.Location.X + to.Width / 2;
				fromY = to.Location.Y + to.Height;
				toX = from.Location.X + from.Width / 2;
				toY = from.Location.Y;
			}
			else if (from.Location.X < to.Location.X)
			{
				fromX = from.Location.X + from.Width;
				fromY = from.Location.Y + from.Height / 2;
				toX = to.Location.X;
				toY = to.Location.Y + to.Height / 2;
			}
			else if (from.Location.X > to.Location.X)
			{
				fromX = to.Location.X + to.Width;
				fromY = to.Location.Y + to.Height / 2;
				toX = from.Location.X;
				toY = from.Location.Y + from.Height / 2;
			}
			else if (from.Location.Y < to.Location.Y)
			{
				fromX = from.Location.X + from.Width / 2;
				fromY = from.Location.Y + from.Height;
				toX = to.Location.X + to.Width / 2;
				toY = to.Location.Y ;
			}
			else if (from.Location.Y > to.Location.Y)
			{
				fromX = to.Location.X + to.Width / 2;
				fromY = to.Location.Y + to.Height;
				toX = from.Location.X + from.Width / 2;
				toY = from.Location.Y;
			}

			// With redefine, the pair is already stored and is only drawn; otherwise the line is
			// drawn only if addCorrectAnswer accepts the pair. A zero coordinate is logged as an
			// error, but the line is still added.
			if (redefine || _answer.addCorrectAnswer((int)from.Tag, (int)to.Tag))
			{
				if (fromX == 0 || toX == 0 || fromY == 0 || toY == 0)
				{
					Log.LogMessage("exam.client.editmatchLinks", LogLevel.Error, "error new line was not set correctly");
				}
				Arrows.addLine(new MyLine(fromX, fromY, toX, toY, (int)from.Tag, (int)to.Tag));
				Log.LogMessage("exam.client.editmatchLinks", LogLevel.Information, "link 1={0},{1} - {2},{3}", fromX, fromY, toX, toY);
				Invalidate();
			}
			// Only links newly created by the user are saved here; redefineAllLinks rebuilds lines
			// from pairs that are already stored.
			if (!redefine)
			{
				ItemUpdate();
			}
		}

		protected override void redefineAllLinks()
		{
			// Arrows is always emptied; it is refilled only when an answer and renderings exist.
			// Each pair's From and To index answerRenderings.
			Arrows.Clear();

			if (_answer != null && answerRenderings != null && answerRenderings.Count > 0)
			{
				foreach (Match.MatchPair m in _answer.CorrectAnswers)
				{
					addLink(answerRenderings[m.From], answerRenderings[m.To], true);
				}
			}

			Invalidate();
		}

		protected override void removeAnswer(MatchControl.MyLine delLine)
		{
			// Removes the pair from the answer's correct list using the line's left and right IDs.
			_answer.removeCorrectAnswer(delLine.leftID, delLine.rightID);
		}

		internal void ClearLinks()
		{
			// Internal wrapper so other classes in the assembly can clear all links.
			clearLinks();
		}

		protected override void clearLinks()
		{
			// Clears the stored pairs and the drawn arrows together, then saves and repaints.
			_answer.CorrectAnswers.Clear();
			Arrows.Clear();
			ItemUpdate();
			Invalidate();
		}


		private void ItemUpdate()
		{
			// Every save of the answer in this control goes through this call.
			_answer.updateMeInStore();
		}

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

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// EditMatchCtrl
			// 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Name = "EditMatchCtrl";
			this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion
	}
}
