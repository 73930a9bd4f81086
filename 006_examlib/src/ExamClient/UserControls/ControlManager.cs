/*
 * Creates the WinForms control that matches an answer's runtime type, with GetEditControl
 * returning the editing variant and GetControl returning the examlib variant. Both methods share
 * one pattern. When called off the UI thread, they re-run themselves on the thread that owns
 * ctrlForUIThread and return that call's result. On the owning thread, they build the control and
 * force its native handle into existence before returning it. An answer of a type not tested, or a
 * null answer, yields null.
 */
namespace ExamClient.UserControls
{
    using examdata.client.examProperties;
    using examdata.client.examProperties.answers;
    using examlib.UserControls;
    using examlib.UserControls.AttachmentUI;
    using examlib.UserControls.ColorPicUI;
    using examlib.UserControls.DragDropUI;
    using examlib.UserControls.DropDownUI;
    using examlib.UserControls.EssayUI;
    using examlib.UserControls.MatchUI;
    using examlib.UserControls.MultiChoiceUI;
    using examlib.UserControls.OrderRankUI;
    using examlib.UserControls.HotSpotUI;
    using ClientExam.QuestionEditors.DragDropUI;
    using ClientExam.QuestionEditors.MatchUI;
    using ClientExam.QuestionEditors.OrderRankUI;
    using System;
    using System.Windows.Forms;

    public static class ControlManager
    {
        /// <summary>
        /// Matches the signature of both factory methods, so either can pass itself to
        /// Control.Invoke and be re-run with the same two arguments.
        /// </summary>
        private delegate CustomUserControl delGetCtrl(AnswerDetail ansDet, Control ctrlForUIThread);
        /// <summary>
        /// Returns a new editing control chosen by ansDet's runtime type, or null when no listed
        /// type matches.
        /// </summary>
        public static CustomUserControl GetEditControl(AnswerDetail ansDet, Control ctrlForUIThread)
        {
            if (ctrlForUIThread.InvokeRequired)
            {
                // On a non-UI thread this blocks until the same method has run on
                // ctrlForUIThread's thread, so the control is always created on the UI thread.
                return ctrlForUIThread.Invoke(new delGetCtrl(ControlManager.GetEditControl), new object[] { ansDet, ctrlForUIThread }) as CustomUserControl;
            }
            else
            {
                CustomUserControl c = null;
                // The type tests run in order and the first match wins, so a type deriving from an
                // earlier-listed type would get that earlier type's control.
                if (ansDet is Attachment)
                {
                    c = new EditAttachmentCtrl();
                }
                else if (ansDet is ColourPic)
                {
                    c = new EditColourPicCtrl();
                }
                else if (ansDet is DragDrop)
                {
                    c = new EditDragDropCtrl();
                }
                else if (ansDet is DropDown)
                {
                    c = new EditDropDownCtrl();
                }
                else if (ansDet is Essay)
                {
                    c = new EditEssayCtrl();
                }
                else if (ansDet is Match)
                {
                    c = new EditMatchCtrl();
                }
                else if (ansDet is HotSpot)
                {
                    c = new EditHotSpotCtrl();
                }
                else if (ansDet is MultiChoice)
                {
                    c = new EditMultiChoice();
                }
                else if (ansDet is OrderRank)
                {
                    c = new EditOrderRankCtrl();
                }
                IntPtr tmp = IntPtr.Zero;
                if (c != null)
                {
                    // Reading Handle makes the native window now, on the UI thread, so the control
                    // belongs to that thread before any caller uses it; the value read is not
                    // kept.
                    tmp = c.Handle;
                }
                return c;
            }
        }

        /// <summary>
        /// Same dispatch and threading as GetEditControl, but builds the non-editing control from
        /// the examlib namespaces for each answer type.
        /// </summary>
        public static CustomUserControl GetControl(AnswerDetail ansDet, Control ctrlForUIThread)
        {
            if (ctrlForUIThread.InvokeRequired)
            {
                return ctrlForUIThread.Invoke(new delGetCtrl(ControlManager.GetControl), new object[] { ansDet, ctrlForUIThread }) as CustomUserControl;
            }
            else
            {
                CustomUserControl c = null;
                if (ansDet is Attachment)
                {
                    c = new AttachmentControl();
                }
                else if (ansDet is ColourPic)
                {
                    c = new ColourPicCtrl();
                }
                else if (ansDet is DragDrop)
                {
                    c = new DragDropControl();
                }
                else if (ansDet is DropDown)
                {
                    c = new DropDownControl();
                }
                else if (ansDet is Essay)
                {
                    c = new EssayControl();
                }
                else if (ansDet is Match)
                {
                    c = new MatchControl();
                }
                else if (ansDet is HotSpot)
                {
                    c = new HotSpotCtrl();
                }
                else if (ansDet is MultiChoice)
                {
                    c = new MultiChoiceCtrl();
                }
                else if (ansDet is OrderRank)
                {
                    c = new OrderRankCtrl();
                }
                IntPtr tmp = IntPtr.Zero;
                if (c != null)
                {
                    // As in GetEditControl, this forces handle creation on the UI thread before
                    // the control is returned.
                    tmp = c.Handle;
                }
                return c;
            }
        }
    }
}
