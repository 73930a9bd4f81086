/*
 * An editor control for an order/rank answer. It draws each answer item as a checkbox button in
 * one vertical column and can switch between three views: items only, editing the start order, and
 * editing the correct order. ViewOnly sets the two edit flags and redraws. setQuestionToDisplay
 * stores the question and its OrderRank answer, then lays out and displays it. DisplayControl
 * rebuilds the buttons from the user order or the correct order and hooks drag handlers only in an
 * edit view. Drags swap entries through moveButtonIndexes, and a drop stores the answer through
 * updateMeInStore.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using ClientExam;
using ClientExam.QuestionWizard;
using ClientExam.QuestionWizard.OrderRankEditPanels;
using examdata;
using examdata.client.examProperties.answers;
using examlib.UserControls;
using examlib.UserControls.OrderRankUI;
using examlib.Usercontrols;

namespace ClientExam.QuestionEditors.OrderRankUI
{
  public class EditOrderRankCtrl : examlib.UserControls.OrderRankUI.OrderRankCtrl, IEditMode
  {
    private System.ComponentModel.IContainer components = null;

    public EditOrderRankCtrl() : base()
    {
      InitializeComponent();
    }

    public override void showPanelForBackground()
    {
      // The background step shows the plain items view, so the buttons get no drag handlers.
      this.ViewOnly(AnswerView.Items);
    }

    #region "Edit"
    internal void ViewOnly(AnswerView val)
    {
      // Both flags are cleared first so that at most one is ever set; Items and any other value
      // leave both off.
      this.EditCorrect = false;
      this.EditStartOrder = false;
      switch (val)
      {
        case AnswerView.StartOrder: this.EditStartOrder = true; break;
        case AnswerView.Correct: this.EditCorrect = true; break;
        case AnswerView.Items:
        default: break;
      }
      this.Display();
    }

    SuperEditPanel[] IEditMode.GetEditPanels()
    {
      // The correct-order panel is built with a parameterless constructor and then init, while the
      // other three panels take the answer and this control in their constructors.
      EditPanelOrderCorrectOrder ePan2 = new EditPanelOrderCorrectOrder();
      ePan2.init(this._answer, this);

      return new SuperEditPanel[4] { 
				new EditPanelOrderItems ( _answer , this), 
				new EditPanelOrderStartOrder  ( _answer , this), 
				ePan2,
				new EditPanelGenericBackImg (_answer, this) , 
			};
    }
    #endregion

    private bool EditStartOrder;
    private bool EditCorrect;
    /// <summary>
    /// Snapshot of the full correct order, taken when a drag starts in the correct view and put
    /// back if the drag leaves a button.
    /// </summary>
    private int[] CorrArray;

    protected override void setQuestionToDisplay(examdata.client.examProperties.Question value)
    {
      // A null question, or one whose answer is not an OrderRank, is ignored, and the previous
      // question stays on show.
      if (value != null && value.answerDetail is examdata.client.examProperties.answers.OrderRank)
      {
        this._question = value;
        this._answer = (OrderRank)this._question.answerDetail;

        this.UpdateLayout();
        this.Display();
      }
    }

    public override void calcMinSize()
    {
      if (this._question != null)
      {
        Size backMin = new Size(50, 50);

        // uint.MaxValue as the background ID means no image; with no items as well, the minimum
        // stays 50x50.
        if (this._answer.AnswerCount == 0 && this._answer.getBackgroundImageID() == uint.MaxValue)
        {
          this._answer.MinSize = backMin;
          return;
        }

        // need chk boxes
        if (this._answer.AnswerCount > 0)
        {
          // Each button takes its height plus an 8 px gap, plus an 8 px top margin. For example, a
          // button height of 24 with 3 items gives (24+8)*3+8 = 104.
          int newHeight = (StaticValues.orderButSize.Height + 8) * this._answer.AnswerCount + 8;
          if (newHeight > backMin.Height)
            backMin.Height = newHeight;

          // One button wide with an 8 px margin on each side.
          int newWidth = StaticValues.orderButSize.Width + 2 * 8;
          if (newWidth > backMin.Width)
            backMin.Width = newWidth;
        }

        // need to chk bground
        if (this._answer.getBackgroundImageID() != uint.MaxValue)
        {
          // The background image can widen or heighten the minimum independently.
          Size imgDims = this._answer.getBackgroundImage().Size;
          if (imgDims.Width > backMin.Width)
            backMin.Width = imgDims.Width;

          if (imgDims.Height > backMin.Height)
            backMin.Height = imgDims.Height;
        }

        this._answer.MinSize = backMin;
      }
    }

    protected override void DisplayControl()
    {
      // Set background
      this.BackColor = this._answer.BackColor;

      this.SuspendLayout();
      // The old buttons are unhooked and disposed before the list is cleared, so handlers from an
      // earlier view do not stay attached.
      this.Controls.Clear();

      // Get rid of the old answer bit
      foreach (CheckBox but in this.AnswerRenderings)
      {
        but.MouseDown -= new System.Windows.Forms.MouseEventHandler(this.GeneralDoDrag);
        but.DragEnter -= new System.Windows.Forms.DragEventHandler(this.GeneralDragEnter);
        but.DragLeave -= new System.EventHandler(this.myBut_DragLeave);
        but.DragDrop -= new System.Windows.Forms.DragEventHandler(this.GeneralDragDrop);
        but.Dispose();
      }
      this.AnswerRenderings.Clear();

      // create a showing order
      if (this._answer.UserCount != this._answer.AnswerCount)
      {
        // If the user order no longer matches the item count (for example after items are added),
        // it is reset to 0..n-1 in item order.
        this._answer.ClearUserAnswers();
        for (int k = 0; k < this._answer.AnswerCount; k++)
          _answer.addUserAnswer(k, k);
      }

      // Add checkbox inside a container
      int leftMargin = 8;
      int tsuspy = 8;
      int posnIndex = 0;	// The display index

      // In the correct view, the count and the index mapping come from the correct list instead of
      // the user order.
      int maxDispAnswers = this._answer.UserCount;
      if (this.EditCorrect)
        maxDispAnswers = this._answer.correctCount;

      for (int ansNum = 0; ansNum < maxDispAnswers; ansNum++)
      {
        int ansIndex = this._answer.getUserAns(ansNum);
        if (this.EditCorrect)
          ansIndex = this._answer.getCorrectAnswer(ansNum);

        examdata.client.examProperties.answers.Item ansItem = this._answer.getAnswer(ansIndex);

        // draw button
        CheckBox myBut = this.setupDragButton();

        // Aspect : Text
        if (!string.IsNullOrEmpty(ansItem.Text))
          myBut.Text = ansItem.Text;

        // Position and size
        myBut.Location = new Point(leftMargin, tsuspy);
        myBut.Size = StaticValues.orderButSize;

        myBut.ForeColor = this._answer.ForeColor;
        myBut.BackColor = this._answer.BackColor;

        myBut.Visible = true;
        // Tag records the button's display position, starting at 0 for the top button.
        myBut.Tag = posnIndex;

        // The item image is loaded on a thread-pool thread; the image ID, the button and the
        // MassStore value are passed in one object array.
        System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(DrawingUtils.SetDisplayImageThreaded), new Object[] { ansItem.ImageID, myBut, ansItem.MassStore });

        this.Controls.Add(myBut);
        this.AnswerRenderings.Add(myBut);

        // Dragging is enabled only in the start-order and correct-order views.
        if (this.EditStartOrder || this.EditCorrect)
        {
          myBut.MouseDown += new System.Windows.Forms.MouseEventHandler(this.GeneralDoDrag);
          myBut.DragEnter += new System.Windows.Forms.DragEventHandler(this.GeneralDragEnter);
          myBut.DragLeave += new System.EventHandler(this.myBut_DragLeave);
          myBut.DragDrop += new System.Windows.Forms.DragEventHandler(this.GeneralDragDrop);
        }

        // Next one drawn down a little way
        tsuspy += myBut.Height + 8;
        posnIndex++;
      }

      // Use the max width and height multiple checkboxes here
      if (this.AnswerRenderings.Count > 0)
      {
        CheckBox lastBut = this.AnswerRenderings[this.AnswerRenderings.Count - 1];

        // The last button is the lowest and all buttons share one size, so its right and bottom
        // edges plus 8 px give the control size.
        this.Size = new Size(lastBut.Right + leftMargin, lastBut.Bottom + leftMargin);

        // Resize to match background
        if (this._answer.getBackgroundImage() != null)
        {
          Size bgSize = this._answer.getBackgroundImage().Size;
          if (this.Size.Width < bgSize.Width)
            this.Width = bgSize.Width;

          if (this.Size.Height < bgSize.Height)
            this.Height = bgSize.Height;
        }
      }

      this.ResumeLayout();
      // The layout event is raised only after layout has resumed and the size is final.
      this.OnLayoutAnswerControl(new Object(), EventArgs.Empty);

    }

    #region Drag methods
    /// <summary>
    /// Positions i and j are swapped in whichever list the current view edits.
    /// </summary>
    protected override void moveButtonIndexes(int i, int j)
    {
      if (this.EditCorrect)
      {
        _answer.swapCorrectAnswers(i, j);
      }
      else
      {
        _answer.swapUserAnswers(i, j);
      }
    }

    protected override void GeneralDragDrop(object sender, System.Windows.Forms.DragEventArgs e)
    {
      base.GeneralDragDrop(sender, e);
      // The drop is handled by the base class first, and then the changed answer is stored.
      _answer.updateMeInStore();
    }

    protected override void myBut_DragLeave(object sender, EventArgs e)
    {
      // restore edit on a leavce
      if (this.EditCorrect)
      {
        // In the correct view, leaving a button restores the snapshot taken at drag start and
        // redraws, undoing swaps made during the drag.
        this._answer.setCorrArray(this.CorrArray);
        this.Display();
      }
      base.myBut_DragLeave(sender, e);
    }

    protected override void GeneralDoDrag(object sender, System.Windows.Forms.MouseEventArgs e)
    {
      // Edit corret , need to catpure the corr array before sending
      if (this.EditCorrect)
      {
        // The snapshot has to be taken before the base drag begins; CurrUserArray is cleared after
        // it returns.
        this.CorrArray = this._answer.getCorrFullArray();
        base.GeneralDoDrag(sender, e);
        this.CurrUserArray = null;
      }
      else
      {
        base.GeneralDoDrag(sender, e);
      }

    }
    #endregion

    protected override void Dispose(bool disposing)
    {
      if (disposing && components != null)
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
      components = new System.ComponentModel.Container();
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
    }
  }
}
