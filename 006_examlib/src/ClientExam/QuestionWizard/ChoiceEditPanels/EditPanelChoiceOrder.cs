/*
 * A wizard panel that switches an EditMultiChoice control to its Order view each time the panel
 * becomes visible, and shows an info line telling the user to drag answers to reorder them.
 */
using System.Windows.Forms;
using ClientExam.QuestionWizard;
using examdata.client.examProperties.answers;
using examlib.UserControls.MultiChoiceUI;

namespace ClientExam.QuestionWizard.ChoiceEditPanels
{
  public class EditPanelChoiceOrder : SuperEditPanel
  {
    private EditMultiChoice _ctrl;
    private MultiChoice _answer;
    private System.ComponentModel.IContainer components;

    public EditPanelChoiceOrder(MultiChoice answer, EditMultiChoice ctrl)
    {
      init(answer, ctrl);
      // The control and answer are also kept here so that the visibility handler can reach the
      // control.
      _ctrl = ctrl;
      _answer = answer;
      InitializeComponent();
      VisibleChanged += EditPanelChoiceOrder_VisibleChanged;
    }

    public override string blurb()
    {
      return ClientShell.getLanguagePhrase("Order Answers");
    }

    public override string ToolTipBlurb()
    {
      return ClientShell.getLanguagePhrase("Re-Order Answers");
    }

    private void EditPanelChoiceOrder_VisibleChanged(object sender, System.EventArgs e)
    {
      // Only becoming visible does anything; hiding the panel leaves the control's view as it is.
      if (Visible)
      {
        InfoLabelText(ClientShell.getLanguagePhrase("Start Order") + " - " + ClientShell.getLanguagePhrase("Drag an answer up or down to re-order them"));
        _ctrl.ViewOnly(AnswerView.Order);
      }
    }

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
      this.SuspendLayout();
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Name = "EditPanelChoiceOrder";
      this.Size = new System.Drawing.Size(448, 240);
      this.ResumeLayout(false);
    }
  }
}
