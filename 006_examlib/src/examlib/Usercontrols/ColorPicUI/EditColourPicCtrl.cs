/*
 * Editor variant of the drawing answer, used while authoring a question. The picture only displays
 * the background, the palette is configured rather than used for drawing, and two edit panels work
 * on the same answer.
 */
using System.Drawing;
using System.Windows.Forms;


using ClientExam.QuestionWizard;
using ClientExam.QuestionWizard.ColorPicEditPanels;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using System.Drawing.Drawing2D;
using Rectangle = System.Drawing.Rectangle;

namespace examlib.UserControls.ColorPicUI
{
    // <summary>
    // a class that will allow edit of values
    // </summary>
    public class EditColourPicCtrl:ColourPicCtrl,IEditMode {
        /// <summary>
        /// The base constructor has already run with inEditMode false and subscribed every palette
        /// handler. This constructor turns edit mode on, blocks drawing, and unhooks draw-mode and
        /// reset so those buttons leave the picture alone.
        /// </summary>
        public EditColourPicCtrl() {
            inEditMode=true;
            pictureBox1.Enabled=false;
            palette1.DrawModeChange-=palette1_DrawModeChange;
            palette1.ResetPicChange-=palette1_ResetPicChange;
        }

        public override void showPanelForBackground() {
            Display();
            palette1.Enabled=false;
        }

        public void showPalette() {
          palette1.Enabled = true;
          Display();
        }

        SuperEditPanel[] IEditMode.GetEditPanels() {
            return new SuperEditPanel[2]{new EditPanelColorPicPalette(_answer, this), new EditPanelGenericBackImg(_answer, this)};
        }



        /// <summary>
        /// MinSize takes the background image's size, or StaticValues.minSize when the image ID is
        /// uint.MaxValue.
        /// </summary>
        public override void calcMinSize() {
            if(_question != null) {
                if(_answer.getBackgroundImageID() != uint.MaxValue) {
                    _answer.MinSize=_answer.getBackgroundImage().Size;
                }
                if(_answer.getBackgroundImageID() == uint.MaxValue) {
                    _answer.MinSize=StaticValues.minSize;
                }
            }
        }

        protected override void PictureHasBeenEdited() {
        }

        // <summary>
        /// update the image in the store
        /// </summary>
        void ItemUpdate(){
          // Saves the answer to its store, then redisplays it.
          _answer.updateMeInStore();
          Display();
        }

    }
}
